Imports System.Threading
Imports RenleTro.CabineTRACK.CALVENEX
Imports RenleTro.Logger
Imports RenleTro.RFID
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID.Impinj.LLRP
Imports RenleTro.Utility

''' <summary>
''' RFID reader control object for Impinj Revolution reader(s)
''' </summary>
Partial Public Class ReaderRevolution
    Inherits Reader

#Region "Constant Declarations"

    ''' <summary>
    ''' Every ROSpec built here uses this one id, which is why starting inventory deletes
    ''' existing specs first.
    ''' </summary>
    Protected Const ROSPEC_ID As UInt32 = &H378C
    ''' <summary>
    ''' Also sets how many per-antenna sets the constructor creates (ids 1 to 32) and the cap on
    ''' mNumAntennas.
    ''' </summary>
    Protected Const MAX_ANTENNAS As Int32 = 32

    Private Const ASYNC_UPDATE_INTERVAL_FAST As Int32 = 10 * 1000          ' equivalent to a reader mode of 2000 tags/second
    Private Const ASYNC_UPDATE_INTERVAL_SLOW As Int32 = 60 * 1000          ' equivalent to a reader mode of 10 tags/second
    Private Const LOST_COMM_TIMEOUT_IDLE As Int32 = 60 * 1000              ' if nothing comes in for 1 minute while idle, assume we lost communication
    Private Const KEEP_ALIVE_INTERVAL As Int32 = 2 * 1000               ' if there is a missed keep-alive message every two seconds, assume we lost communication

#End Region

#Region "enumerations"

    ''' <summary>
    ''' Enumeration of commands understood by the RFID reader control object
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ControlCommands As Integer
        ' odd # => synchronous, even # => asynchronous
        InventoryStart
        InventoryStop
        WriteTagStart
        WriteTagStop
        TagRead
        ClearAntennaBuffer
        AntennaFault
        ProcessTimeout
        ChangeRFPower
        GetReaderStatus
    End Enum

    ''' <summary>
    ''' Enumeration of RFID states that the RFID reader control object can be in.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum CtrlState As Byte
        Initializing                ' initial state - object is establishing a connection to the reader
        Idle                        ' RFID reader is idle; ready to accept commands
        ReadTags                    ' RFID reader is reading tags
        WriteTags                   ' RFID reader is writing to read tags
        GetReaderStatus             ' RFID reader is being queried for status or other information
        AntennaFault                ' RFID reader detected antenna fault(s)
        Stopped = 254               ' RFID reader is stopped as a result of a Stop command
        Errored = 255               ' RFID reader is stopped as a result of a general error
    End Enum

#End Region

#Region "data structures"

    ''' <summary>
    ''' Data structure for storing transmit power levels and indices.
    ''' </summary>
    Protected Class TxPowerList

#Region "class variables"

        ''' <summary>
        ''' Keyed by transmit power in 1/100 dBm, with the chip index as the value. The list
        ''' stays sorted by power, so the nearest-power searches walk it in ascending order.
        ''' </summary>
        Protected mTxPowerAndIndex As SortedList(Of UInt16, UInt16)

#End Region

#Region "public methods"

        ''' <summary>
        ''' Create a new TxPowerList object.
        ''' </summary>
        Public Sub New()
            mTxPowerAndIndex = New SortedList(Of UInt16, UInt16)
        End Sub

        ''' <summary>
        ''' Returns the number of points stored in the object.
        ''' </summary>
        ''' <returns>Number of points (386 means there is a sensitivity given in dBm for every IC index up to 386)</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Count() As Integer
            Get
                Return mTxPowerAndIndex.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the transmit power given in 1/100 dBm steps. 
        ''' For example, a power of 3000 = 30.00 dBm
        ''' </summary>
        ''' <param name="Index">Reader chip's power index</param>
        ''' <value>value (in dBm*100) for a given power</value>
        Default Public ReadOnly Property TxPower(ByVal Index As UInt16) As UInt16
            Get
                ' The argument is looked up among the stored chip indices, and the power stored
                ' with it is returned. An index not stored yields &HFFFF.
                If mTxPowerAndIndex.ContainsValue(Index) Then
                    Return mTxPowerAndIndex.Keys(mTxPowerAndIndex.IndexOfValue(Index))
                Else
                    Return &HFFFF
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the transmit power in dBm as a double value. 
        ''' For example, a power of 30.14dBm will be returned as 30.14
        ''' </summary>
        ''' <param name="Index">Reader chip's power index</param>
        ''' <value>value (in dBm) for a given power </value>
        Public ReadOnly Property TxPower_dBm(ByVal Index As UInt16) As Double
            Get
                ' A missing entry comes through as &HFFFF, which reads as 655.35 dBm here.
                Return TxPower(Index) / 100
            End Get
        End Property

        ''' <summary>
        ''' Returns the power setting in dBm closest to the one specified in dBm. For exact match, ignore the difference between the indices.
        ''' </summary>
        ''' <param name="LookupTxPower_dBm">The power specified in dBm.</param>
        ''' <returns>The power setting corresponding to the closest power, in dBm. (The closest match is the one which has a smaller variance.)</returns>
        Function FindClosestTxPower(ByVal LookupTxPower_dBm As Double) As Double
            ' Rounds to the nearest 1/100 dBm, so 30.1 becomes 3010. CUShort raises
            ' OverflowException for a negative result or one above 655.35 dBm.
            Dim lookupPower_100thdBm As UInt16 = CUShort(Math.Round(LookupTxPower_dBm * 100, 0))
            Dim closestPower As UInt16 = FindClosestTxPower(lookupPower_100thdBm)
            ' An empty table gives &HFFFF, which comes back as 655.35 dBm.
            Return closestPower / 100
        End Function

        ''' <summary>
        ''' Returns the power setting in 1/100 dBm closest to the one specified in 1/100 dBm. For exact match, ignore the difference between the indices.
        ''' </summary>
        ''' <param name="LookupTxPower">The power specified in dBm*100.</param>
        ''' <returns>The power setting corresponding to the closest power, in dBm*100. (The closest match is the one which has a smaller variance.)</returns>
        ''' <remarks></remarks>
        Function FindClosestTxPower(ByVal LookupTxPower As UInt16) As UInt16
            If Count <= 0 Then Return &HFFFF

            ' prev starts at 0, but the lowest entry has no lower neighbour, so a lookup below
            ' it returns the lowest entry. For example, table {1000, 1500} and lookup 400 give
            ' 1000.
            Dim prev As UInt16 = 0 ' 0 transmit power
            Dim prevDiff As UInt32
            For Each power As UInt16 In mTxPowerAndIndex.Keys
                ' Entries are visited in ascending order, so the first entry above the lookup
                ' and the one before it bracket the lookup. prev is never above the lookup
                ' here, so neither subtraction goes negative.
                If power > LookupTxPower Then
                    prevDiff = LookupTxPower - prev
                    ' The strict comparison sends ties to the higher power. With table {1000,
                    ' 1026}, lookup 1013 gives 13 against 13 and returns 1026, while lookup
                    ' 1012 returns 1000.
                    If prevDiff < (power - LookupTxPower) AndAlso power <> mTxPowerAndIndex.Keys(0) Then
                        Return prev
                    Else
                        Return power
                    End If
                End If
                prev = power
            Next

            ' Reached when the lookup is at or above every entry, so the highest power is
            ' returned.
            Return prev
        End Function

        ''' <summary>
        ''' Returns the closest power setting to the one specified in dBm and sets it, as well as its index in the value referred to by the first parameter.
        ''' </summary>
        ''' <param name="LookupTxPower_dBm">The power specified in dBm.</param>
        ''' <param name="TxPowerIndex">The chip index of the settings value.</param>
        ''' <param name="TxPower_dBm">The closest power setting, in dBm.</param>
        Sub FindClosestTxPower(ByVal LookupTxPower_dBm As Double, ByRef TxPowerIndex As Integer, ByRef TxPower_dBm As Double)
            ' Same rounding and OverflowException range as the function overload. A no-match
            ' result of &HFFFF becomes 655.35 dBm.
            Dim lookupPower_100thdBm As UInt16 = CUShort(Math.Round(LookupTxPower_dBm * 100, 0))
            Dim closestPower As UInt16 = 0
            FindClosestTxPower(lookupPower_100thdBm, TxPowerIndex, closestPower)
            TxPower_dBm = closestPower / 100
        End Sub


        ''' <summary>
        ''' Returns the closest power setting to the one specified in dBm and sets it, as well as its index in the value referred to by the first parameter.
        ''' </summary>
        ''' <param name="LookupTxPower">The power specified in 1/100 dBm.</param>
        ''' <param name="TxPowerIndex">The chip index of the settings value.</param>
        ''' <param name="TxPower">The closest power setting, in 1/100 dBm.</param>
        Sub FindClosestTxPower(ByVal LookupTxPower As UInt16, ByRef TxPowerIndex As Integer, ByRef TxPower As UInt16)
            ' The outputs default to -1 and &HFFFF and stay that way for an empty table. A
            ' lookup at or above the highest entry gets the highest entry.
            TxPowerIndex = -1
            TxPower = &HFFFF
            If Count <= 0 Then
                Return
            End If

            Dim prev As UInt16 = 0 ' 0 transmit power
            ' As in the function overload, a lookup below the lowest entry resolves to the
            ' lowest entry.
            Dim prevIndex As UInt16 = 0
            Dim prevDiff As UInt32
            For Each kvp As KeyValuePair(Of UInt16, UInt16) In mTxPowerAndIndex
                Dim power As UInt16 = kvp.Key
                Dim idx As UInt16 = kvp.Value

                If power > LookupTxPower Then ' if we find the next power setting that is higher than the given power...
                    prevDiff = LookupTxPower - prev ' find the difference between this lookup value and the lower bound, 
                    If prevDiff < (power - LookupTxPower) AndAlso power <> mTxPowerAndIndex.Keys(0) Then ' if it is lower than the difference between the higher bound...
                        TxPowerIndex = prevIndex ' use the lower boundary
                        TxPower = prev
                    Else
                        TxPowerIndex = idx ' otherwise use the higher boundary
                        TxPower = power
                    End If
                    Exit For
                End If
                prevIndex = idx
                prev = power
            Next
            If TxPowerIndex = -1 Then
                TxPowerIndex = prevIndex
                TxPower = prev
            End If
        End Sub

        ''' <summary>
        ''' Gets the chip index of the specified power.
        ''' </summary>
        ''' <param name="TxPower_dBm">a power value in dBm</param>
        ''' <value>Index of the closest power to the given TxPower_dBm</value>
        ''' <remarks></remarks>
        Function GetTxPowerIndex(ByVal TxPower_dBm As Double) As UInt16
            ' Snaps to the nearest table power first, so every value maps to a real chip index.
            ' An empty table yields &HFFFF.
            Return GetTxPowerIndex(FindClosestTxPower(CUShort(Math.Round(TxPower_dBm * 100, 0))))
        End Function


        ''' <summary>
        ''' Gets the chip index of the specified power.
        ''' </summary>
        ''' <param name="TxPower">Transmit power (in 1/100 dBm).</param>
        ''' <value>Index of the given TxPower ( to get the best fit, use FindClosestTxPower(), first )</value>
        ''' <remarks></remarks>
        Function GetTxPowerIndex(ByVal TxPower As UInt16) As UInt16
            ' Exact match only. Use the Double overload, or FindClosestTxPower first, to get
            ' the nearest entry.
            If mTxPowerAndIndex.ContainsKey(TxPower) Then
                Return mTxPowerAndIndex.Item(TxPower)
            End If

            Return &HFFFF
        End Function

        ''' <summary>
        ''' Add a Tx Power level to the list of available transmit powers.
        ''' </summary>
        ''' <param name="Index">the chip's power index</param>
        ''' <param name="TxPower">the value (in 1/100 dBm) corresponding to the given power</param>
        Sub Add(ByVal Index As UInt16, ByVal TxPower As UInt16)
            ' The power is the key, so adding a power already present throws
            ' ArgumentException. Two chip indices with the same power cannot both be stored.
            mTxPowerAndIndex.Add(TxPower, Index)
        End Sub

        ''' <summary>
        ''' Clear all entries.
        ''' </summary>
        Sub Clear()
            mTxPowerAndIndex.Clear()
        End Sub

        ''' <summary>
        ''' Walks the contents of the transmit power table.
        ''' </summary>
        Sub DebugPrint()
            For Each f As UInt16 In mTxPowerAndIndex.Keys
                Dim index As Integer = mTxPowerAndIndex.Item(f)
                Dim dBm As Double = f / 100
            Next
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Internal class to store Receive Sensitivities and Indices.
    ''' </summary>
    Protected Class RxSensitivityList

#Region "constant declarations"

        ''' <summary>
        ''' Stored sensitivities are offsets from this value: dBm = -80 + stored. For example, a
        ''' stored 20 means -60 dBm.
        ''' </summary>
        Protected Const ABSOLUTE_SENSITIVITY As Int32 = -80

#End Region

#Region "class variables"

        ''' <summary>
        ''' Keyed by relative sensitivity (0 to 80), with the chip index as the value. The list
        ''' is kept sorted so the nearest-value searches can walk upward.
        ''' </summary>
        Protected mRxSensitivityAndIndex As SortedList(Of UInt16, UInt16)

#End Region

#Region "public methods"

        ''' <summary>
        ''' Create a new RxSensitivityList object.
        ''' </summary>
        Public Sub New()
            mRxSensitivityAndIndex = New SortedList(Of UInt16, UInt16)
        End Sub

        ''' <summary>
        ''' Returns the number of points stored in the object.
        ''' </summary>
        ''' <returns>Number of points (386 means there is a sensitivity given in dBm for every IC index up to 386)</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Count() As Integer
            Get
                Return mRxSensitivityAndIndex.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the Rx Sensitivity value as a byte: -80 to 0 dBm is represented with 0 to 80.
        ''' </summary>
        ''' <param name="Index">Reader chip's power index</param>
        ''' <value>relative RxSensitivity level</value>
        Default Public ReadOnly Property RxSensitivity(ByVal Index As UInt16) As UInt16
            Get
                ' The argument is looked up among the stored sensitivity keys, and the
                ' matching key itself is returned. Anything not stored yields &HFFFF.
                If mRxSensitivityAndIndex.ContainsKey(Index) Then
                    Return mRxSensitivityAndIndex.Keys(mRxSensitivityAndIndex.IndexOfKey(Index))
                Else
                    Return &HFFFF
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the absolute Rx sensitivity in dBm (for Impinj Speedway Revolution Readers, RX sensitivity is between -80dBm and 0dBm).
        ''' We just store a relative representation: 0 to 80.
        ''' This gives us a little extra room should we need to extend the range in the future.
        ''' </summary>
        ''' <param name="Index">Returns the RxSensitivity in dBm, corresponding to the given chip index.</param>
        ReadOnly Property RxSensitivity_dBm(ByVal Index As UInt16) As Int32
            Get
                ' A missing entry gives -80 + 65535 = 65455.
                Return ABSOLUTE_SENSITIVITY + RxSensitivity(Index)
            End Get
        End Property

        ''' <summary>
        ''' Returns the closest Rx Sensitivity to the one specified in dBm. For exact match, ignore the difference between the indices.
        ''' </summary>
        ''' <param name="LookupRxSensitivity_dBm">The Rx Sensitiviity value in dBm</param>
        ''' <returns>The RxSensitivity_dBm corresponding to the closest RxSensitivity (The closest match is the one which has a smaller variance.)</returns>
        Function FindClosestRxSensitivity(ByVal LookupRxSensitivity_dBm As Int32) As Integer
            ' CUShort raises OverflowException for anything below -80 dBm. For example, -60
            ' dBm becomes 20.
            Dim lookupSensitivity As UInt16 = CUShort(LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY)
            ' Values of 0 dBm and above are pinned to 80, the top of the relative range, so +3
            ' dBm is treated as 0 dBm.
            If LookupRxSensitivity_dBm >= 0 Then
                lookupSensitivity = -ABSOLUTE_SENSITIVITY
            End If

            Dim closestSensitivity As UInt16 = FindClosestRxSensitivity(lookupSensitivity)
            ' Converts the relative result back to dBm. An empty table gives -80 + 65535 =
            ' 65455.
            Return ABSOLUTE_SENSITIVITY + closestSensitivity
        End Function

        ''' <summary>
        ''' Returns the RxSensitivity closest to the one specified. For exact match, ignore the difference between the indices.
        ''' </summary>
        ''' <param name="LookupRxSensitivity">The RX Sensitivity in relative sensitivity format (from -80 to 0 dBm is converted to 0 - 80).</param>
        ''' <returns>The closest match to the specified LookupSensitivity (The closest match is the one which has a smaller variance.)</returns>
        Function FindClosestRxSensitivity(ByVal LookupRxSensitivity As UInt16) As UInt16
            If Count <= 0 Then Return &HFFFF

            ' prev starts at 255, not 0. For a lookup below the lowest entry, the masked
            ' difference wraps to a large number, so the lowest entry wins. For example,
            ' lookup 5 gives (5 - 255) And &HFFFF = 65286 against a small nextDiff.
            Dim prev As UInt16 = &HFF
            Dim prevDiff As UInt16
            For Each sens As UInt16 In mRxSensitivityAndIndex.Keys
                If sens > LookupRxSensitivity Then ' if we find the next power setting that is higher than the given power
                    ' The And &HFFFF keeps CUShort from raising OverflowException when the
                    ' lookup is below prev. The negative difference wraps instead of throwing.
                    prevDiff = CUShort((CInt(LookupRxSensitivity) - prev) And &HFFFF) ' find the difference between this lookup value and the lower boundary
                    Dim nextDiff As UInt16 = sens - LookupRxSensitivity
                    ' Ties go to the higher entry.
                    If prevDiff < nextDiff Then ' if it is lower than the difference between the higher bound...
                        Return prev ' use the lower boundary
                    Else
                        Return sens ' otherwise use the higher boundary
                    End If
                End If
                prev = sens
            Next

            ' When the lookup is at or above every entry, the highest sensitivity is returned.
            Return prev
        End Function

        ''' <summary>
        ''' Returns the RxSensitivity closest to the one specified in dBm and its index.
        ''' </summary>
        ''' <param name="LookupRxSensitivity_dBm">The RX Sensitivity in dBm.</param>
        ''' <param name="RxSensitivityIndex">Will contain the index of the closest match to the LookupRxSensitivity_dBm position.</param>
        ''' <param name="RxSensitivity_dBm">Will contain the position of the closest match to the LookupRxSensitivity_dBm position.</param>
        Sub FindClosestRxSensitivity(ByVal LookupRxSensitivity_dBm As Int32, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity_dBm As Integer)
            ' Unlike the function overload, there is no pinning here. Below -80 dBm throws
            ' OverflowException, and values above 0 dBm map above 80.
            Dim lookupSensitivity As UInt16 = CUShort(LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY)
            Dim closestSensitivity As UInt16 = 0
            FindClosestRxSensitivity(lookupSensitivity, RxSensitivityIndex, closestSensitivity)
            ' Reuses RxSensitivity_dBm with the relative value as the key, so a no-match
            ' &HFFFF becomes 65455.
            RxSensitivity_dBm = Me.RxSensitivity_dBm(closestSensitivity)
        End Sub

        ''' <summary>
        ''' Returns the RxSensitivity closest to the one specified in Rx Sensitivity units and its index.
        ''' </summary>
        ''' <param name="LookupRxSensitivity">The RX Sensitivity in Rx Sensitivity units coded as a byte for Impinj Speedway Revolution Readers.</param>
        ''' <param name="RxSensitivityIndex">Will contain the index of the closest match to the LookupRxSensitivity_dBm position.</param>
        ''' <param name="RxSensitivity">Will contain the position of the closest match to the LookupRxSensitivity_dBm position.</param>
        Sub FindClosestRxSensitivity(ByVal LookupRxSensitivity As UInt16, ByRef RxSensitivityIndex As Integer, ByRef RxSensitivity As UInt16)
            ' The outputs stay -1 and &HFFFF for an empty table, and also when the lookup is
            ' at or above the highest entry, because the loop only assigns them on finding a
            ' higher sensitivity.
            RxSensitivityIndex = -1
            RxSensitivity = &HFFFF
            If Count <= 0 Then
                Return
            End If

            ' prevIndex starts at &HFFFF. For lookups below 255 the starting prev of 255 makes
            ' the lower side lose on the first entry, so that index is not reported.
            Dim prev As UInt16 = &HFF, prevIndex As UInt16 = &HFFFF
            Dim prevDiff As UInt16
            For Each sensKVP As KeyValuePair(Of UInt16, UInt16) In mRxSensitivityAndIndex
                Dim sens As UInt16 = sensKVP.Key
                Dim idx As UInt16 = sensKVP.Value

                If sens > LookupRxSensitivity Then ' if we find the next power setting that is higher than the given power
                    prevDiff = CUShort((CInt(LookupRxSensitivity) - prev) And &HFFFF) ' find the difference between this lookup value and the lower boundary
                    Dim nextDiff As UInt16 = sens - LookupRxSensitivity
                    If prevDiff < nextDiff Then ' if it is lower than the difference between the higher bound...
                        RxSensitivityIndex = prevIndex
                        RxSensitivity = prev
                    Else
                        RxSensitivityIndex = idx ' otherwise use the higher boundary
                        RxSensitivity = sens
                    End If
                    Exit For
                End If
                prevIndex = idx
                prev = sens
            Next
        End Sub

        ''' <summary>
        ''' Gets the chip index of the specified RxSensitivity_dBm.
        ''' </summary>
        ''' <param name="RxSensitivity_dBm">an RxSensitivity value in dBm units</param>
        ''' <value>Index of the closest RxSensitivity level to the given one</value>
        ''' <remarks></remarks>
        Function GetRxSensitivityIndex(ByVal RxSensitivity_dBm As Int32) As UInt16
            ' CUShort throws below -80 dBm. Values above 0 dBm are not pinned, but the nearest
            ' search then returns the highest entry anyway.
            Return GetRxSensitivityIndex(FindClosestRxSensitivity(CUShort(RxSensitivity_dBm - ABSOLUTE_SENSITIVITY)))
        End Function

        ''' <summary>
        ''' Gets the chip index of the specified RxSensitivity (cast as a byte).
        ''' </summary>
        ''' <param name="RxSensitivity">RX Sensitivity level (in relative RX Sensitivity units)</param>
        ''' <value>Index of the given RxSensitivity</value>
        ''' <remarks></remarks>
        Function GetRxSensitivityIndex(ByVal RxSensitivity As UInt16) As UInt16
            If mRxSensitivityAndIndex.ContainsKey(RxSensitivity) Then
                Return mRxSensitivityAndIndex.Item(RxSensitivity)
            End If
            Return &HFFFF
        End Function

        ''' <summary>
        ''' Add a Rx sensitivty to the list of available RxSensitivitys.
        ''' </summary>
        ''' <param name="Index">The chip's power index.</param>
        ''' <param name="RxSensitivity">The value (in 0-80 scale) corresponding to the given power.</param>
        Sub Add(ByVal Index As UInt16, ByVal RxSensitivity As UInt16)
            ' The sensitivity value is the key, so a duplicate value throws ArgumentException.
            mRxSensitivityAndIndex.Add(RxSensitivity, Index)
        End Sub

        ''' <summary>
        ''' Clear all entries.
        ''' </summary>
        Sub Clear()
            mRxSensitivityAndIndex.Clear()
        End Sub

        ''' <summary>
        ''' Walks the contents of the Receive Sensitivity table.
        ''' </summary>
        Sub DebugPrint()
            For Each f As UInt16 In mRxSensitivityAndIndex.Keys
                Dim index As Integer = mRxSensitivityAndIndex.Item(f)
                Dim dBm As Int32 = RxSensitivity_dBm(f)
            Next
        End Sub

#End Region

    End Class

#End Region

#Region "class variables"

    ''' <summary>
    ''' This is four service-monitor intervals in milliseconds. ThreadMain waits this long for
    ''' work before re-reading antenna connection states; an interval of 15 seconds would give
    ''' 60000 ms.
    ''' </summary>
    Dim mTimeout As Int32 = SERVICE_MONITOR_INTERVAL * 1000 * 4
    Dim mLastErrorMessage As String

    Protected mMfrNameCode As UInt32
    Protected mModelNameCode As UInt32
    Protected mFirmwareVersion As String
    Protected mNumAntennas As Int32

    ''' <summary>
    ''' LLRP communications object - handles talking to the reader.
    ''' </summary>
    ''' <remarks></remarks>
    Protected mLLRPComm As LLRPComm

    ''' <summary>
    ''' Data structure storing list of antennas on this reader.
    ''' </summary>
    ''' <remarks></remarks>
    Protected mAntennaConfig As New SortedList(Of Int32, AntennaConfig)
    ''' <summary>
    ''' Filled from the reader's capabilities in GetReaderCapabilities and cleared on every
    ''' reconnect. Until then, index lookups return &amp;HFFFF.
    ''' </summary>
    Protected mTxPowerList As New TxPowerList
    Protected mRxSensitivityList As New RxSensitivityList

    ''' <summary>
    ''' The Reader's serial number in Hexadecimal format (no spaces)
    ''' </summary>
    ''' <remarks></remarks>
    Dim mSerialNumber As String = Nothing

    ' temporary variables
    Dim mCurrentROSpec As ROSpec
    Dim mROAlreadyDeleted As Boolean = False
    Dim mLostErrorMessage As ERROR_MESSAGE = Nothing
    Dim mLostErrorDescription As String

    ''' <summary>
    ''' Whether the device has been connected at least once.
    ''' </summary>
    Protected mWasConnected As Boolean = False

    ''' <summary>
    ''' The current state of the device.
    ''' </summary>
    ''' <remarks></remarks>
    Protected mCurrentState As CtrlState = CtrlState.Initializing

    ''' <summary>
    ''' Queue for storing commands for processing in order.
    ''' </summary>
    Private mQueue As BlockingQueue(Of ControlMessage)

    ' currently processed commands
    Dim mTagActivity As SortedList(Of Int32, Hashtable)
    Dim mTagActivityList As Queue(Of TagActivity)
    Dim mContinuousInventory As Boolean = False
    Dim mWriting As Boolean = False
    Dim mEnabled As Boolean = False
    ''' <summary>
    ''' Created with an Infinite due time and period, so the callback does not run until Change
    ''' is called with real values.
    ''' </summary>
    Dim mUpdateTimer As New Threading.Timer(AddressOf PeriodicWatchdogTask, Nothing, Timeout.Infinite, Timeout.Infinite)
    Dim mLostCommTimeout As Int32 = LOST_COMM_TIMEOUT_IDLE
    Dim mNewCommand As ManualResetEvent
    Dim mDone As ManualResetEvent

#End Region

#Region "constructor/destructor"

    ''' <summary>
    ''' Creates a new RFIDController object to a Speedway Revolution reader.
    ''' </summary>
    ''' <param name="ReaderConfig">An instance of ReaderConfiguration which contains all necessary parameters to connect to the reader</param>
    ''' <param name="License">Licensing information to be used by the reader</param>
    Sub New(ByVal ReaderConfig As ReaderConfiguration, ByVal License As ReaderLicense)
        MyBase.New(ReaderConfig.ReaderId, License)
        AntennaConfiguration = ReaderConfig.AntennaConfigList
        ' One duplicate-suppression set per antenna id from 1 to 32. Indexing with any other
        ' id throws KeyNotFoundException.
        mTagActivity = New SortedList(Of Int32, Hashtable)(MAX_ANTENNAS)
        For i As Integer = 1 To MAX_ANTENNAS
            mTagActivity.Add(i, New Hashtable)
        Next
        mTagActivityList = New Queue(Of TagActivity)
        mQueue = New BlockingQueue(Of ControlMessage)(100000)

        mNewCommand = New ManualResetEvent(False)
        mDone = New ManualResetEvent(False)

        ' mEnabled is still False at this point, so the reader starts disabled and ThreadMain
        ' will not connect until Enable() is called.
        If mEnabled Then
            Enable()
        End If
    End Sub

#End Region

#Region "public methods"

    ''' <summary>
    ''' Disables the device from being able to connect.
    ''' </summary>
    Public Overrides Sub Disable()
        mEnabled = False
    End Sub

    ''' <summary>
    ''' Allows the device to be able to connect.
    ''' </summary>
    Public Overrides Sub Enable()
        mEnabled = True
    End Sub

    ''' <summary>
    ''' Returns the device's serial number as a string.
    ''' </summary>
    ''' <returns>the unique serial number of the device</returns>
    Public Overrides Function GetSerialNumber() As String
        ' Nothing until GetReaderIdentification has succeeded at least once.
        Return mSerialNumber
    End Function

    ''' <summary>
    ''' Whether there is a connection to the device.
    ''' </summary>
    Public Overrides ReadOnly Property IsConnected As Boolean
        Get
            ' False until the first connect creates mLLRPComm, and False again after
            ' SetDisconnected clears it.
            If mLLRPComm IsNot Nothing AndAlso mLLRPComm.IsConnected Then
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Whether or not the device is enabled.
    ''' </summary>
    Public Overrides ReadOnly Property IsEnabled() As Boolean
        Get
            Return mEnabled
        End Get
    End Property

    ''' <summary>
    ''' The type of this device.
    ''' </summary>
    Public Overrides ReadOnly Property Type() As ReaderType
        Get
            Return ReaderType.ImpinjRevolution
        End Get
    End Property

#End Region

#Region "Impinj-specific public methods"

    ''' <summary>
    ''' Is the reader idle? (aka not reading or writing)
    ''' </summary>
    Public ReadOnly Property IsIdle As Boolean
        Get
            ' CInt(True) is -1 in Visual Basic, so the Or is nonzero when either flag is set.
            ' Idle means neither continuous inventory nor writing is active.
            Return CBool(CInt(mContinuousInventory) Or CInt(mWriting)) = False
        End Get
    End Property

    ''' <summary>
    ''' Getter/setter for the list of antenna for this device.
    ''' </summary>
    Public Property AntennaConfiguration() As List(Of AntennaConfig)
        Get
            ' Returns a new list, but it holds the same AntennaConfig objects the reader
            ' updates, such as their Connected flag.
            Return mAntennaConfig.Values.ToList
        End Get
        Set(value As List(Of AntennaConfig))
            ' Clearing comes first. A null list, or a duplicate AntennaId that makes Add throw
            ' ArgumentException, leaves only the antennas added before the failure.
            mAntennaConfig.Clear()
            For Each ant As AntennaConfig In value
                mAntennaConfig.Add(ant.AntennaId, ant)
            Next
        End Set
    End Property

#End Region

#Region "Impinj-specific event declarations"

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal sender As ReaderRevolution, ByVal IsConnected As Boolean)
    Public Delegate Sub RFIDReadPerformedDelegate(ByVal sender As ReaderRevolution, ByVal TagTID As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As ReaderRevolution)
    Public Delegate Sub StatusChangeDelegate(ByVal sender As ReaderRevolution, ByVal Status As CtrlState)

    ''' <summary>
    ''' Raised when the connection to the device changes.
    ''' sender: sending object;
    ''' IsConnected: true: the device connected; false: the device disconnected
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate

    ''' <summary>
    ''' Raised when a notifiation comes from the device that an RFID transaction has completed
    ''' sender: sending RFID reader;
    ''' TagTID: The basic Tag ID of the read tag (first 32 bits or 8 hex digits of serial number).
    ''' </summary>
    Public Event RFIDReadPerformed As RFIDReadPerformedDelegate

    ''' <summary>
    ''' Raised when the RFID reader control times out while trying to process a command.
    ''' sender: sending RFID reader
    ''' </summary>
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate

    ''' <summary>
    ''' Raised when the status of the RFID reader control object changes.
    ''' sender: sending RFID reader;
    ''' Status: the new status of the RFID reader
    ''' </summary>
    Public Event StatusChange As StatusChangeDelegate

#End Region

#Region "RFID control method implementations"

    ''' <summary>
    ''' Read a specific tag currently visible by the RFID reader.
    ''' </summary>
    ''' <param name="EPCData">The serial number of the tag. Returns Nothing on failure.</param>
    ''' <param name="ErrMsg">Error message on failure.</param>
    ''' <returns>Returns True on success, False on error.</returns>
    ''' <remarks>This method is not yet implemented.</remarks>
    Public Overrides Function ReadTag(ByRef EPCData As String, ByRef ErrMsg As String) As Boolean
        ErrMsg = NOT_IMPLEMENTED
        Return False
    End Function

    ''' <summary>
    ''' Write specific tag currently visible by the RFID reader.
    ''' </summary>
    ''' <param name="EPCData">The serial number of the tag.</param>
    ''' <param name="ErrMsg">Error message on failure.</param>
    ''' <returns>Returns True if successful.</returns>
    ''' <remarks>This method is not yet implemented.</remarks>
    Public Overrides Function WriteTag(ByVal EPCData As String, ByRef ErrMsg As String) As Boolean
        ErrMsg = NOT_IMPLEMENTED
        Return False
    End Function

    ''' <summary>
    ''' Perform an inventory of all tags currently visible by the RFID reader. Returns immediately at maximum # of tags, or if no tags remain.
    ''' </summary>
    ''' <param name="MaxTags">Maximum # of tags to return.</param>
    ''' <param name="TagList">Returns a queue of tag information (serial number, antenna, signal strength, timestamp etc).</param>
    ''' <param name="RemainingTags">Returns the # of tags that remain at the end of the read.</param>
    ''' <param name="ErrMsg">Error message (on failure).</param>
    ''' <returns>Returns True on success, False on failure.</returns>
    Public Overrides Function PollInventory(ByVal MaxTags As Integer, _
                                   ByRef TagList As List(Of TagActivity), _
                                   ByRef RemainingTags As Int32, _
                                   ByRef ErrMsg As String) As Boolean
        Dim RetVal As Boolean = False

        ErrMsg = NO_ERROR_DESCRIPTION
        TagList = New List(Of TagActivity)

        Try
            ' Takes at most MaxTags entries in arrival order. A MaxTags of 0 or less returns
            ' an empty list and leaves everything queued. The worker thread fills and clears
            ' the queue under the same lock.
            SyncLock mTagActivityList
                While mTagActivityList.Count > 0 AndAlso TagList.Count < MaxTags
                    TagList.Add(mTagActivityList.Dequeue)
                End While

                ' On an exception this line is skipped, so RemainingTags keeps whatever value the
                ' caller passed in.
                RemainingTags = mTagActivityList.Count
            End SyncLock

            RetVal = True

        Catch ex As Exception
            ErrMsg = String.Format(ERR_UNKNOWN_EXCEPTION_OCCURRED_IN, ex.Message)
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Clear all EPC tags from the antenna list.
    ''' </summary>
    ''' <param name="AntennaId">Id of the antenna to be cleared.</param>
    ''' <param name="ErrMsg">Returns an error message on failure.</param>
    ''' <returns>Returns True on success, false on failure.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ClearAntennaBuffer(ByVal AntennaId As Integer, ByRef ErrMsg As String) As Boolean
        Dim Success As Boolean = False

        ErrMsg = NO_ERROR_DESCRIPTION

        ' ThreadMain drains mQueue only while the reader is enabled and connected.
        If Not IsEnabled OrElse Not IsConnected Then
            ErrMsg = CMD_RFID_CTRL_NOT_CONNECTED
            Return False
        End If

        Dim clearCommand As New ControlMessage(ControlCommands.ClearAntennaBuffer, CUShort(AntennaId))
        mQueue.Enqueue(clearCommand)

        ' This waits with no timeout. ProcessCommand signals FailedEvent, with the exception
        ' text in ErrorMessage, for an antenna id it has no buffer for.
        Select Case WaitHandle.WaitAny({clearCommand.CompletedEvent, clearCommand.FailedEvent}, Timeout.Infinite, False)

            Case 0 ' Done
                Success = True
            Case 1 ' Failed
                ErrMsg = clearCommand.ErrorMessage
            Case Else
                ErrMsg = TIMEOUT_UNKNOWN_ERROR

        End Select

        Return Success
    End Function

    ''' <summary>
    ''' Start polling for tags.
    ''' </summary>
    ''' <param name="ReaderMode">Reader mode.</param>
    ''' <param name="ErrMsg">Error message on failure.</param>
    ''' <returns>Returns True on success.</returns>
    Public Overrides Function StartInventory(ByVal ReaderMode As Integer, ByRef ErrMsg As String) As Boolean
        Dim Success As Boolean = False

        If Not IsConnected Then
            ErrMsg = CMD_RFID_CTRL_NOT_CONNECTED

            Return False
        End If

        ' The mode is boxed as an Integer. ProcessInventoryStart converts it back with CInt,
        ' which selects the BuildROSpec(Int32) overload, the only one that applies reader
        ' modes.
        Dim start As New ControlMessage(ControlCommands.InventoryStart, ReaderMode)
        mQueue.Enqueue(start)

        ' This blocks with no timeout until the worker thread handles the command. A
        ' disconnect after the IsConnected check leaves the caller waiting until the reader is
        ' connected again and the queue is drained.
        Select Case WaitHandle.WaitAny({start.CompletedEvent, start.FailedEvent}, Timeout.Infinite, False)
            Case 0 ' COMPLETED
                Success = True
            Case 1
                ErrMsg = start.ErrorMessage
            Case Else
                ErrMsg = TIMEOUT_UNKNOWN_ERROR
        End Select

        Return Success
    End Function

    ''' <summary>
    ''' Stop polling for tags.
    ''' </summary>
    ''' <param name="ErrMsg">returns an error message on failure.</param>
    ''' <returns>Returns True on success, False on failure.</returns>
    Public Overrides Function StopInventory(ByRef ErrMsg As String) As Boolean
        Dim Success As Boolean = False

        If Not IsConnected Then
            ErrMsg = CMD_RFID_CTRL_NOT_CONNECTED
            Success = False
        Else
            Dim stop_ As New ControlMessage(ControlCommands.InventoryStop)
            mQueue.Enqueue(stop_)

            ' Only CompletedEvent is awaited. ProcessInventoryStop always sets it, so this
            ' returns True once the command is handled, and ErrMsg then carries "Inventory was
            ' not running." when no inventory was active.
            Success = stop_.CompletedEvent.WaitOne(Timeout.Infinite, False)

            If Success Then
                ErrMsg = stop_.ErrorMessage
            Else
                ErrMsg = TIMEOUT_UNKNOWN_ERROR
            End If
        End If

        Return Success
    End Function

#End Region

#Region "Impinj Reader Control Operations"

    Private Sub ProcessInventoryStart(ByVal message As ControlMessage)
        ' A new inventory starts with empty per-antenna sets and an empty pending queue. Every
        ' tag in the field is reported again, and nothing from a previous run is polled.
        For i As Integer = 1 To MAX_ANTENNAS
            mTagActivity(i).Clear()
        Next
        SyncLock mTagActivityList
            mTagActivityList.Clear()
        End SyncLock

        ' Every spec this class builds uses ROSPEC_ID, so existing specs are deleted before
        ' the new one is added. The delete and add results are not checked; only the enable
        ' result decides success.
        DeleteAllSpecs()
        mCurrentROSpec = BuildROSpec(CInt(message.Payload))
        Impinj.AddROSpec(mLLRPComm, mCurrentROSpec)

        ' Specs are built Disabled, so nothing is read until this enable succeeds. A failed
        ' enable signals FailedEvent with NO_ADD_RO_SPEC.
        If Impinj.EnableROSpec(mLLRPComm, mCurrentROSpec.ROSpecID) Then
            mContinuousInventory = True
            SetState(CtrlState.ReadTags)

            message.CompletedEvent.Set()
        Else
            message.ErrorMessage = NO_ADD_RO_SPEC

            message.FailedEvent.Set()
        End If
    End Sub

    ''' <summary>
    ''' This stops the watchdog timer, deletes all specs on the reader and clears the inventory
    ''' flag. CompletedEvent is always set, and ErrorMessage notes when no inventory was
    ''' running.
    ''' </summary>
    Private Sub ProcessInventoryStop(ByVal message As ControlMessage)
        mUpdateTimer.Change(Timeout.Infinite, Timeout.Infinite)
        StopROSpec()
        If mContinuousInventory Then
            mContinuousInventory = False
        Else
            message.ErrorMessage = "Inventory was not running."
        End If
        message.CompletedEvent.Set()
    End Sub

    ''' <summary>
    ''' Carries out a single queued command.
    ''' </summary>
    ''' <param name="message">the command to carry out</param>
    Private Sub ProcessCommand(ByVal message As ControlMessage)
        Select Case message.Command
            Case ControlCommands.InventoryStart
                Try
                    ProcessInventoryStart(message)
                Catch ex As Exception
                    ' The caller waits on these events, so a spec that cannot be built or
                    ' sent fails the command before ThreadMain logs the exception.
                    message.ErrorMessage = String.Format(ERR_UNKNOWN_EXCEPTION_OCCURRED_IN, ex.Message)
                    message.FailedEvent.Set()
                    Throw
                End Try
            Case ControlCommands.InventoryStop
                ProcessInventoryStop(message)
            Case ControlCommands.TagRead
                ' Reports that arrive while continuous inventory is off are dropped, including
                ' ones already queued before a stop.
                If mContinuousInventory Then
                    CollectInventoryEPCData(CType(message.Payload, List(Of TagReportData)))
                End If
            Case ControlCommands.ClearAntennaBuffer
                Try
                    ' Payload is the antenna id. Ids outside 1..32 throw KeyNotFoundException,
                    ' which is caught here.
                    mTagActivity(CUShort(message.Payload)).Clear()
                    message.CompletedEvent.Set()
                Catch ex As Exception
                    message.ErrorMessage = ex.Message
                    message.FailedEvent.Set()
                End Try
            Case ControlCommands.AntennaFault
                ' Only configured antennas are flagged. GetReaderAntennaProperties may set
                ' Connected back on its next read from the reader.
                If mAntennaConfig.ContainsKey(CUShort(message.Payload)) Then
                    mAntennaConfig.Item(CUShort(message.Payload)).Connected = False
                End If

                ' This is logged for any antenna id, configured or not.
                Log(LogLevel.Fatal, "CabineTRACK.Devices.Impinj::CollectAntennaFAultStatus - Detected antenna fault in antenna {0}.", CUShort(message.Payload).ToString())
            Case ControlCommands.WriteTagStart

            Case ControlCommands.WriteTagStop
                ' CompletedEvent is set only when a write was in progress.
                StopROSpec()
                If mWriting Then
                    mWriting = False
                    message.CompletedEvent.Set()
                End If
            Case ControlCommands.ProcessTimeout
                RaiseEvent RFIDProcessTimeout(Me)
                If mWriting Then
                    ' Not Implemented. Cancel write tag access spec.
                ElseIf mContinuousInventory Then
                    ' Not implemented. Cancel inventory
                End If
            Case ControlCommands.ChangeRFPower

            Case ControlCommands.GetReaderStatus

        End Select
    End Sub

#End Region

#Region "Thread-Reading Structure and Objects"

    ''' <summary>
    ''' A command queued for the background thread.
    ''' </summary>
    Private NotInheritable Class ControlMessage

        ''' <summary>
        ''' The type of command for this entry
        ''' </summary>
        ''' <remarks></remarks>
        Public Command As ControlCommands

        ''' <summary>
        ''' event to be set when the command completes
        ''' </summary>
        ''' <remarks></remarks>
        Public CompletedEvent As ManualResetEvent

        ''' <summary>
        ''' event to be set when the command fails
        ''' </summary>
        ''' <remarks></remarks>
        Public FailedEvent As ManualResetEvent

        ''' <summary>
        ''' A specific ERR_xxxx constant outlining what happened. 
        ''' </summary>
        ''' <remarks></remarks>
        Public ErrorMessage As String = NO_ERROR_DESCRIPTION

        ''' <summary>
        ''' The input parameter to the command
        ''' </summary>
        ''' <remarks></remarks>
        Public Payload As Object

        ''' <summary>
        ''' The worker thread sets one of the two events per handled command. Callers wait on
        ''' them with WaitAny or WaitOne.
        ''' </summary>
        Public Sub New(ByVal Command As ControlCommands)
            Me.Command = Command
            CompletedEvent = New ManualResetEvent(False)
            FailedEvent = New ManualResetEvent(False)
        End Sub

        ''' <summary>
        ''' Payload types by command are: InventoryStart, an Integer reader mode;
        ''' ClearAntennaBuffer and AntennaFault, an antenna id; TagRead, a List(Of
        ''' TagReportData). ProcessCommand converts accordingly, and a mismatch throws.
        ''' </summary>
        Public Sub New(ByVal Command As ControlCommands, ByVal Payload As Object)
            Me.New(Command)
            Me.Payload = Payload
        End Sub

    End Class

#End Region

#Region "Thread"

    ''' <summary>
    ''' thread main function
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub ThreadMain()
        ' Order matters: WaitAny reports the lowest signalled index, so TerminateEvent wins over
        ' queued work when both are set.
        Dim waitHandles As WaitHandle() = {TerminateEvent, mQueue.ReadSignal, mNewCommand}
        Dim exitLoop As Boolean = False
        Dim signal As Int32 = WaitHandle.WaitTimeout
        Do
            Try
                ' This is checked first on every pass, so a stop is honoured before more
                ' commands run. Specs are deleted while the connection is still open.
                If TerminateEvent.WaitOne(0, False) Then ' exiting
                    StopROSpec()
                    mContinuousInventory = False
                    mWriting = False
                    exitLoop = True
                    Continue Do
                End If

                If IsEnabled Then
                    If IsConnected Then
                        ' Everything queued is drained before waiting again, so tag reports,
                        ' antenna faults and caller commands are handled in arrival order on
                        ' this thread.
                        While Not mQueue.IsEmpty
                            ProcessCommand(mQueue.Dequeue())
                        End While

                        ' Index 0 loops back to the stop check, and index 1 loops back to
                        ' drain the queue. A timeout after mTimeout, or index 2, re-reads the
                        ' antenna connection states.
                        signal = WaitHandle.WaitAny(waitHandles, mTimeout, False)
                        Select Case signal
                            Case 0, 1
                                ' handled at the top of the loop
                            Case 2
                                GetReaderAntennaProperties()
                            Case WaitHandle.WaitTimeout
                                GetReaderAntennaProperties()
                        End Select
                    Else
                        InitializeConnection()
                    End If
                End If
            Catch ex As Exception
                ' Any exception only marks the state Errored and logs it. The loop keeps
                ' running and tries again on the next pass.
                SetState(CtrlState.Errored)
                Log(LogLevel.Debug, "CabineTRACK.Devices.Impinj::ContinuousThreadMain() - Unknown eror in inventory control loop: {0}", ex.Message)
            End Try
        Loop Until exitLoop

        ' This raises ConnectionStatusChanged(False) whether or not a connection was ever
        ' made. The reader is reset and closed only if still connected.
        SetDisconnected()

        SetState(CtrlState.Stopped)
    End Sub

#End Region

#Region "Comm and Reader Functionality"

#Region "LLRP Utility functions"

#Region "API Changes"

    ''' <summary>
    ''' Builds an ROSpec for inventory to read EPC tags -- continuous inventory,
    ''' using the specified reader mode for settings.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function BuildROSpec() As ROSpec
        ' now set up the Reader Operation Spec
        Dim spec As ROSpec
        ' This starts on enable and stops the ROSpec after 2000 ms. BuildROSpecFreeRun builds
        ' a spec with the same settings.
        Dim boundarySpec As New ROBoundarySpec With {.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate), _
                                                     .ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, 2000)} ' Stop after 2 seconds.

        ' create an inventory spec
        Dim stopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.Duration, 0)

        Dim inventoryCmd As New C1G2InventoryCommand(True)
        inventoryCmd.SubParameters.Add(New C1G2RFControl(2, 0))
        inventoryCmd.SubParameters.Add(New C1G2SingulationControl(4, C1G2SingulationControl.SALType.Dynamic, 0))
        inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))

        Dim parameterSpec As New InventoryParameterSpec(2000, AirProtocols.EPCGlobalClass1Gen2)

        ' Now build the spec. Add the ROBoundarySpec and inventory.
        Dim aiSpec As New AISpec
        ' specify all the active antennas
        ' set their tx power level to the one specified in the ant. configuration
        ' set their receive sensitivity to the one specified in the ant. config
        For Each ant As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            ' Disabled antennas are left out of both the antenna list and the per-antenna
            ' settings. If none are enabled, AntennaIDs stays empty.
            If ant.Value.Enabled Then
                parameterSpec.SubParameters.Add(BuildAntennaConfiguration(CType(ant.Key, UInt16), ant.Value.TxPower_dBm, ant.Value.RxSensitivity_dBm, inventoryCmd))
                aiSpec.AntennaIDs.Add(CType(ant.Key, UInt16))
            End If
        Next
        aiSpec.SubParameters.Add(stopTrigger)
        aiSpec.SubParameters.Add(parameterSpec)
        Dim tagReportContentSelector As New TagReportContentSelector
        tagReportContentSelector.EnableAccessSpecID = True
        tagReportContentSelector.EnableAntennaID = True
        tagReportContentSelector.EnableChannelIndex = True
        tagReportContentSelector.EnableFirstSeenTimestamp = True
        tagReportContentSelector.EnableInventoryParameterSpecID = True
        tagReportContentSelector.EnableLastSeenTimestamp = True
        tagReportContentSelector.EnablePeakRSSI = True
        tagReportContentSelector.EnableROSpecID = True
        tagReportContentSelector.EnableSpecIndex = True
        tagReportContentSelector.EnableTagSeenCount = True
        Dim epcMemSelector As New C1G2EPCMemorySelector(True, True)
        tagReportContentSelector.SubParameters.Add(epcMemSelector)
        ' With N = 1 a report is sent after every tag rather than batched. Each report becomes
        ' one TagRead entry in mQueue through OnRoAccessReportHandler.
        Dim reportSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        reportSpec.SubParameters.Add(tagReportContentSelector)

        ' Create the ROSpec
        spec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        ' The spec is created Disabled, so it does not run until EnableROSpec is sent after
        ' AddROSpec.
        spec.SubParameters.Add(boundarySpec)
        spec.SubParameters.Add(aiSpec)
        spec.SubParameters.Add(reportSpec)

        Return spec
    End Function

    ''' <summary>
    ''' Builds an ROSpec for inventory to read EPC tags -- continuous inventory,
    ''' using the accuracy specified.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function BuildROSpecFreeRun() As ROSpec
        ' now set up the Reader Operation Spec
        Dim spec As ROSpec
        Dim boundarySpec As New ROBoundarySpec With {.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate), _
                                                     .ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, 2000)} ' Stop after 2 seconds.

        ' create an inventory spec
        Dim stopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.Duration, 0)

        Dim inventoryCmd As New C1G2InventoryCommand(True)
        inventoryCmd.SubParameters.Add(New C1G2RFControl(2, 0))
        inventoryCmd.SubParameters.Add(New C1G2SingulationControl(4, C1G2SingulationControl.SALType.Dynamic, 0))
        inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))

        Dim parameterSpec As New InventoryParameterSpec(2000, AirProtocols.EPCGlobalClass1Gen2)

        ' Now build the spec. Add the ROBoundarySpec and inventory.
        Dim aiSpec As New AISpec
        ' specify all the active antennas
        ' set their tx power level to the one specified in the ant. configuration
        ' set their receive sensitivity to the one specified in the ant. config
        For Each ant As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            If ant.Value.Enabled Then
                parameterSpec.SubParameters.Add(BuildAntennaConfiguration(CType(ant.Key, UInt16), ant.Value.TxPower_dBm, ant.Value.RxSensitivity_dBm, inventoryCmd))
                aiSpec.AntennaIDs.Add(CType(ant.Key, UInt16))
            End If
        Next
        aiSpec.SubParameters.Add(stopTrigger)
        aiSpec.SubParameters.Add(parameterSpec)
        Dim tagReportContentSelector As New TagReportContentSelector
        tagReportContentSelector.EnableAccessSpecID = True
        tagReportContentSelector.EnableAntennaID = True
        tagReportContentSelector.EnableChannelIndex = True
        tagReportContentSelector.EnableFirstSeenTimestamp = True
        tagReportContentSelector.EnableInventoryParameterSpecID = True
        tagReportContentSelector.EnableLastSeenTimestamp = True
        tagReportContentSelector.EnablePeakRSSI = True
        tagReportContentSelector.EnableROSpecID = True
        tagReportContentSelector.EnableSpecIndex = True
        tagReportContentSelector.EnableTagSeenCount = True
        Dim epcMemSelector As New C1G2EPCMemorySelector(True, True)
        tagReportContentSelector.SubParameters.Add(epcMemSelector)
        Dim reportSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        reportSpec.SubParameters.Add(tagReportContentSelector)

        ' Create the ROSpec
        spec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        spec.SubParameters.Add(boundarySpec)
        spec.SubParameters.Add(aiSpec)
        spec.SubParameters.Add(reportSpec)

        Return spec
    End Function

    ''' <summary>
    ''' Build an inventory spec according to one of the Reader Modes defined by Impinj. 
    '''     0       (Hybrid, Timing A; Max Throughput)
    '''         Mode provides a balance between aggressiveness and tag read reliability.
    '''         This mode attempts to read more tags per second by starting the inventory 
    '''         (in  A) with 0 tags in the Reader Chip's memory. The session target is 
    '''         set to toggle when switching states. It then performs up to three more 
    '''         State A inventory rounds starting with only 1 tag.  This is repeated for 
    '''         State B with switches back and forth between 2 (initial) and 16 (subsequent).  
    '''         The session target is set to SL for State B inventories.
    '''     1       (High Throughput MillerM=4)
    '''         This mode is used to read tags with a lower Tari, cableLength, adaptive
    '''         dwell time. This allows a number of tags to interact with the reader but
    '''         the inventory is less robust. This mode should be used with brick antennas
    '''         or medium memory chips.
    '''     2       (Dense Reader Best Perfornamce)
    '''         This mode is used for covering the most tags using 10 tags per session 
    '''         and both sessions to make sure to cover all possible tags.
    '''     3       (Max Read Rate)
    '''         This mode is used to read the tag population at a very high rate.
    '''     4       (Max Miller Performance)
    '''         This mode generatest he strongest signal from the tag for the reader
    '''         to try and interact with.
    ''' </summary>
    ''' <param name="ReaderMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function BuildROSpec(ByVal ReaderMode As Int32) As ROSpec
        ' now set up the Reader Operation Spec
        Dim spec As ROSpec
        Dim boundarySpec As New ROBoundarySpec With {.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate), _
                                                     .ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)} ' Run until the spec is deleted (StopInventory).

        ' create an inventory spec
        Dim stopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.Duration, 0)

        Dim inventoryCmd As New C1G2InventoryCommand(True)
        inventoryCmd.SubParameters.Add(New C1G2RFControl(2, 0))

        ' In this method the modes differ only in search type: mode 1 uses DeselectOnly, while
        ' 0, 2, 3 and 4 use DualTarget, all with the same singulation control. Any other value
        ' adds neither, so the command carries RF control only.
        Select Case ReaderMode
            Case 0
                inventoryCmd.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))
                inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))
            Case 1
                inventoryCmd.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))
                inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DeselectOnly))
            Case 2
                inventoryCmd.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))
                inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))
            Case 3
                inventoryCmd.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))
                inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))
            Case 4
                inventoryCmd.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))
                inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))
        End Select

        Dim parameterSpec As New InventoryParameterSpec(2000, AirProtocols.EPCGlobalClass1Gen2)

        ' Now build the spec. Add the ROBoundarySpec and inventory.
        Dim aiSpec As New AISpec
        ' specify all the active antennas
        ' set their tx power level to the one specified in the ant. configuration
        ' set their receive sensitivity to the one specified in the ant. config
        For Each ant As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            If ant.Value.Enabled Then
                parameterSpec.SubParameters.Add(BuildAntennaConfiguration(CType(ant.Key, UInt16), ant.Value.TxPower_dBm, ant.Value.RxSensitivity_dBm, inventoryCmd))
                aiSpec.AntennaIDs.Add(CType(ant.Key, UInt16))
            End If
        Next
        aiSpec.SubParameters.Add(stopTrigger)
        aiSpec.SubParameters.Add(parameterSpec)
        Dim tagReportContentSelector As New TagReportContentSelector
        tagReportContentSelector.EnableAccessSpecID = True
        tagReportContentSelector.EnableAntennaID = True
        tagReportContentSelector.EnableChannelIndex = True
        tagReportContentSelector.EnableFirstSeenTimestamp = True
        tagReportContentSelector.EnableInventoryParameterSpecID = True
        tagReportContentSelector.EnableLastSeenTimestamp = True
        tagReportContentSelector.EnablePeakRSSI = True
        tagReportContentSelector.EnableROSpecID = True
        tagReportContentSelector.EnableSpecIndex = True
        tagReportContentSelector.EnableTagSeenCount = True
        Dim epcMemSelector As New C1G2EPCMemorySelector(True, True)
        tagReportContentSelector.SubParameters.Add(epcMemSelector)
        Dim impinjReportSelector As New ImpinjTagReportContentSelector
        impinjReportSelector.SubParameters.Add(New ImpinjEnableSerializedTID(ImpinjSerializedTIDMode.Enabled))
        Dim reportSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        reportSpec.SubParameters.Add(tagReportContentSelector)
        ' Serialized TID reporting is added for every mode of 2 or above, including values
        ' past 4.
        If ReaderMode >= 2 Then
            reportSpec.SubParameters.Add(impinjReportSelector)
        End If

        ' Create the ROSpec
        spec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        spec.SubParameters.Add(boundarySpec)
        spec.SubParameters.Add(aiSpec)
        spec.SubParameters.Add(reportSpec)

        Return spec
    End Function

    ''' <summary>
    ''' Builds an ROSpec for inventory to read EPC tags -- continuous inventory,
    ''' using the accuracy specified.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function BuildROSpec(ByVal DurationTime_ms As UInt32) As ROSpec
        ' now set up the Reader Operation Spec
        Dim spec As ROSpec
        ' Only the AISpec duration comes from the argument; the ROSpec still stops after 2000
        ' ms. Overload resolution picks this over BuildROSpec(Int32) only for a UInt32
        ' argument.
        Dim boundarySpec As New ROBoundarySpec With {.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate), _
                                                     .ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, 2000)} ' Stop after 2 seconds.

        ' create an inventory spec
        Dim stopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.Duration, DurationTime_ms)

        Dim inventoryCmd As New C1G2InventoryCommand(True)
        inventoryCmd.SubParameters.Add(New C1G2RFControl(2, 0))
        inventoryCmd.SubParameters.Add(New C1G2SingulationControl(4, C1G2SingulationControl.SALType.Dynamic, 0))
        inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))

        Dim parameterSpec As New InventoryParameterSpec(2000, AirProtocols.EPCGlobalClass1Gen2)

        ' Now build the spec. Add the ROBoundarySpec and inventory.
        Dim aiSpec As New AISpec
        ' specify all the active antennas
        ' set their tx power level to the one specified in the ant. configuration
        ' set their receive sensitivity to the one specified in the ant. config
        For Each ant As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            If ant.Value.Enabled Then
                parameterSpec.SubParameters.Add(BuildAntennaConfiguration(CType(ant.Key, UInt16), ant.Value.TxPower_dBm, ant.Value.RxSensitivity_dBm, inventoryCmd))
                aiSpec.AntennaIDs.Add(CType(ant.Key, UInt16))
            End If
        Next
        aiSpec.SubParameters.Add(stopTrigger)
        aiSpec.SubParameters.Add(parameterSpec)
        Dim tagReportContentSelector As New TagReportContentSelector
        tagReportContentSelector.EnableAccessSpecID = True
        tagReportContentSelector.EnableAntennaID = True
        tagReportContentSelector.EnableChannelIndex = True
        tagReportContentSelector.EnableFirstSeenTimestamp = True
        tagReportContentSelector.EnableInventoryParameterSpecID = True
        tagReportContentSelector.EnableLastSeenTimestamp = True
        tagReportContentSelector.EnablePeakRSSI = True
        tagReportContentSelector.EnableROSpecID = True
        tagReportContentSelector.EnableSpecIndex = True
        tagReportContentSelector.EnableTagSeenCount = True
        Dim epcMemSelector As New C1G2EPCMemorySelector(True, True)
        tagReportContentSelector.SubParameters.Add(epcMemSelector)
        Dim reportSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        reportSpec.SubParameters.Add(tagReportContentSelector)

        ' Create the ROSpec
        spec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        spec.SubParameters.Add(boundarySpec)
        spec.SubParameters.Add(aiSpec)
        spec.SubParameters.Add(reportSpec)

        Return spec
    End Function

    ''' <summary>
    ''' Builds an ROSpec for inventory to read EPC tags -- continuous inventory,
    ''' using the accuracy specified.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function BuildROSpec(ByVal ROSpecDuration_ms As UInt32, ByVal AISpecDurationTime_ms As UInt32) As ROSpec
        ' now set up the Reader Operation Spec
        Dim spec As ROSpec
        ' Both durations come from the arguments, in milliseconds.
        Dim boundarySpec As New ROBoundarySpec With {.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate), _
                                                     .ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, ROSpecDuration_ms)} ' Stop after ROSpecDuration_ms.

        ' create an inventory spec
        Dim stopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.Duration, AISpecDurationTime_ms)

        Dim inventoryCmd As New C1G2InventoryCommand(True)
        inventoryCmd.SubParameters.Add(New C1G2RFControl(2, 0))
        inventoryCmd.SubParameters.Add(New C1G2SingulationControl(4, C1G2SingulationControl.SALType.Dynamic, 0))
        inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))

        Dim parameterSpec As New InventoryParameterSpec(2000, AirProtocols.EPCGlobalClass1Gen2)

        ' Now build the spec. Add the ROBoundarySpec and inventory.
        Dim aiSpec As New AISpec
        ' specify all the active antennas
        ' set their tx power level to the one specified in the ant. configuration
        ' set their receive sensitivity to the one specified in the ant. config
        For Each ant As KeyValuePair(Of Integer, AntennaConfig) In mAntennaConfig
            If ant.Value.Enabled Then
                parameterSpec.SubParameters.Add(BuildAntennaConfiguration(CType(ant.Key, UInt16), ant.Value.TxPower_dBm, ant.Value.RxSensitivity_dBm, inventoryCmd))
                aiSpec.AntennaIDs.Add(CType(ant.Key, UInt16))
            End If
        Next
        aiSpec.SubParameters.Add(stopTrigger)
        aiSpec.SubParameters.Add(parameterSpec)
        Dim tagReportContentSelector As New TagReportContentSelector
        tagReportContentSelector.EnableAccessSpecID = True
        tagReportContentSelector.EnableAntennaID = True
        tagReportContentSelector.EnableChannelIndex = True
        tagReportContentSelector.EnableFirstSeenTimestamp = True
        tagReportContentSelector.EnableInventoryParameterSpecID = True
        tagReportContentSelector.EnableLastSeenTimestamp = True
        tagReportContentSelector.EnablePeakRSSI = True
        tagReportContentSelector.EnableROSpecID = True
        tagReportContentSelector.EnableSpecIndex = True
        tagReportContentSelector.EnableTagSeenCount = True
        Dim epcMemSelector As New C1G2EPCMemorySelector(True, True)
        tagReportContentSelector.SubParameters.Add(epcMemSelector)
        Dim reportSpec As New ROReportSpec(ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
        reportSpec.SubParameters.Add(tagReportContentSelector)

        ' Create the ROSpec
        spec = New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled)
        spec.SubParameters.Add(boundarySpec)
        spec.SubParameters.Add(aiSpec)
        spec.SubParameters.Add(reportSpec)

        Return spec
    End Function

    ''' <summary>
    ''' Builds a custom AntennaConfiguration using the specified antenna id, tx power, and RFControl.
    ''' </summary>
    ''' <param name="AntennaId">the id of the antenna to set he power level on</param>
    ''' <param name="TxPower_dBm">the power level to use (in dBm)</param>
    ''' <param name="RxSensitivity_dBm">the receive sensitivity (in dBm)</param>
    ''' <param name="C1G2IC">the C1G2InventoryCommand object which will be used as the Air Protocol Inventory parameters</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function BuildAntennaConfiguration(ByVal AntennaId As UInt16, _
                                                 ByVal TxPower_dBm As Double, _
                                                 ByVal RxSensitivity_dBm As Int32, _
                                                 ByVal C1G2IC As C1G2InventoryCommand) As EPCglobal.LLRP.AntennaConfiguration
        ' Requested values are snapped to the nearest entries of the reader's own tables, so
        ' the index lookups below find exact matches.
        TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
        ' Sensitivities of 0 dBm and above are pinned to 0 dBm. Anything below -80 dBm throws
        ' OverflowException.
        RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)

        Dim ant As EPCglobal.LLRP.AntennaConfiguration = EPCglobal.LLRP.AntennaConfiguration.NewAntennaConfiguration(AntennaId)
        ' With empty tables both index lookups give &HFFFF, and that value is what gets sent.
        ant.RFReceiver.Add(New RFReceiver(mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm)))
        ant.RFTransmitter.Add(New RFTransmitter(TX_HOP_TABLE_DEFAULT_ID, 1000, mTxPowerList.GetTxPowerIndex(TxPower_dBm)))
        ' The same C1G2InventoryCommand instance is added to every antenna configuration built
        ' for one spec.
        ant.AirProtocolInventoryCommandSettings.Add(C1G2IC)

        Return ant
    End Function

    ''' <summary>
    ''' Queues tag activity for PollInventory. A null or empty list is ignored.
    ''' </summary>
    Protected Sub HandleInventory(ByVal TagList As List(Of TagActivity))
        If TagList IsNot Nothing Then
            If TagList.Count < 1 Then
                Return
            End If
            Try
                For Each activity As TagActivity In TagList
                    Dim epc As String = activity.EPCTag
                    Dim calvenex As CALVENEXEmployee = TryCast(activity.EPCTag, CALVENEXEmployee)
                    ' CALVENEXEmployee entries bypass the per-antenna set and are queued on every
                    ' report. Other EPCs are queued only the first time they appear on that
                    ' antenna since the last clear.
                    If calvenex IsNot Nothing Then
                        SyncLock mTagActivityList
                            mTagActivityList.Enqueue(activity)
                        End SyncLock
                    ElseIf mTagActivity(activity.Antenna).ContainsKey(epc) = False Then
                        ' Keyed by EPC. The same EPC seen on another antenna is tracked
                        ' separately and queued again.
                        mTagActivity(activity.Antenna).Add(epc, epc)
                        SyncLock mTagActivityList
                            mTagActivityList.Enqueue(activity)
                        End SyncLock
                    End If
                Next
            Catch ex As Exception

                ' An antenna outside 1..32 throws KeyNotFoundException inside the loop. The
                ' rest of this list is dropped, while entries already queued stay.
                Log(LogLevel.Debug, "CabineTRACK.Devices.ReaderRevolution::HandleInventory() - Unknown exception while handling inventory: {0}", ex)
            End Try

        End If
    End Sub

#Region "local communication and command control functionality"

    ''' <summary>
    ''' StatusChange is raised only on an actual change. Handlers run before mCurrentState is
    ''' updated, so they should read the Status argument.
    ''' </summary>
    Protected Sub SetState(ByVal NewState As CtrlState)
        If mCurrentState <> NewState Then
            RaiseEvent StatusChange(Me, NewState)
        End If
        mCurrentState = NewState
    End Sub

#Region "Reader Connection Utilities"

    ''' <summary>
    ''' Starts communicating with the reader device.
    ''' </summary>
    Private Sub InitializeConnection()

        SetState(CtrlState.Initializing)
        ' On failure the state goes to Stopped, not Errored. The 2-second sleep paces the
        ' reconnect attempts made from ThreadMain.
        If Not ConnectLLRPReader(mReaderId) Then
            SetState(CtrlState.Stopped)
            Thread.Sleep(2000)
        Else

            If ConfigureDevice() Then
                mWasConnected = True
                RaiseEvent ConnectionStatusChanged(Me, True)
                SetState(CtrlState.Idle)
            Else
                ' Dropping the connection here makes the next ThreadMain pass build a new
                ' LLRPComm and run the whole configuration again.
                SetDisconnected()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets the device and reads and sets up its configuration.
    ''' </summary>
    ''' <returns>True if the device is ready for use.</returns>
    Private Function ConfigureDevice() As Boolean
        Dim retVal As Boolean = False

        ' Order matters here. The reset deletes leftover specs. Impinj extensions are enabled
        ' before SetReaderConfiguration sends ImpinjInventorySearchMode. Capabilities fill the
        ' power and sensitivity tables that SetReaderConfiguration looks up. Each step runs
        ' only if the previous one succeeded.
        If ResetDevice() Then
            retVal = EnableImpinjExtensions()
            If retVal Then
                retVal = GetReaderIdentification()
            End If
            If retVal Then
                retVal = GetReaderCapabilities()
            End If
            If retVal Then
                retVal = SetReaderConfiguration()
            End If
            If retVal Then
                ' Its result does not affect whether configuration succeeds.
                GetReaderAntennaProperties()
            End If
            If Not retVal Then
                ' A failed reset skips this log entry.
                Log(LogLevel.Error, "CabineTRACK.Devices.ReaderRevolution::ConfigureDevice() - failed to configure the device. Status = {0} ({1}): {2}", _
                    CUShort(mLLRPComm.LastStatus.StatusCode), mLLRPComm.LastStatus.StatusCode, mLLRPComm.LastStatus.ErrorDescription)
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Reads the connection state of the antennas from the device.
    ''' </summary>
    ''' <returns></returns>
    Protected Function GetReaderAntennaProperties() As Boolean
        Dim retVal As Boolean
        Dim params As List(Of Parameter) = Nothing
        ' Only antennas present in mAntennaConfig are updated. Ports the reader reports beyond
        ' them are ignored.
        If GetReaderConfig(mLLRPComm, GetReaderConfigRequestedData.AntennaProperties, params, 0, 0, 0) Then
            For Each par As Parameter In params
                Dim parType As UInt16 = GetParameterType(par)
                If parType = ParameterType.AntennaProperties Then
                    Dim props As AntennaProperties = CType(par, AntennaProperties)
                    If mAntennaConfig.ContainsKey(props.AntennaID) Then
                        mAntennaConfig.Item(props.AntennaID).Connected = props.AntennaConnected
                    End If
                End If
            Next
            retVal = True
        Else
            retVal = False
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' The serial number is taken only from a MACAddress identification; other types leave it
    ''' unchanged.
    ''' </summary>
    Protected Function GetReaderIdentification() As Boolean
        Dim retVal As Boolean
        Dim params As List(Of Parameter) = Nothing
        If GetReaderConfig(mLLRPComm, GetReaderConfigRequestedData.Identification, params, 0, 0, 0) Then
            For Each par As Parameter In params
                Dim parType As UInt16 = GetParameterType(par)
                If parType = ParameterType.Identification Then
                    Dim ident As Identification = CType(par, Identification)
                    Select Case ident.IDType
                        Case IdentificationType.MACAddress
                            mSerialNumber = ident.ReaderID.ToArray().AsString("X2", "")
                        Case IdentificationType.EPCGlobal96

                    End Select
                End If
            Next

            ' Succeeds only with a non-empty serial number. mSerialNumber is not cleared
            ' first, so a value from an earlier connection remains if the reader sends no MAC
            ' address.
            retVal = (String.IsNullOrEmpty(mSerialNumber) = False)
        Else
            Log(LogLevel.Error, ERR_CANT_GET_DEVICE_ID)
            retVal = False
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Request device capabilities (transmit power and receive sensitivity tables).
    ''' </summary>
    ''' <returns></returns>
    Protected Function GetReaderCapabilities() As Boolean
        Dim retVal As Boolean

        ' Both tables are rebuilt from scratch on each connection. A duplicate power or
        ' sensitivity value in the response throws ArgumentException from Add, which reaches
        ' the handler in ThreadMain.
        mTxPowerList.Clear()
        mRxSensitivityList.Clear()
        Dim params As List(Of Parameter) = Nothing
        If GetDeviceCapabilities(mLLRPComm, GetReaderCapabilitiesRequestedData.All, params) Then
            For Each par As Parameter In params
                Dim parType As UInt16 = GetParameterType(par)
                Select Case parType
                    Case ParameterType.GeneralDeviceCapabilities
                        Dim cap As GeneralDeviceCapabilities = CType(par, GeneralDeviceCapabilities)
                        mMfrNameCode = cap.DeviceManufacturerName
                        mModelNameCode = cap.ModelName
                        mFirmwareVersion = cap.ReaderFirmwareVersion
                        ' Capped at MAX_ANTENNAS to match the per-antenna sets built in the
                        ' constructor.
                        mNumAntennas = Math.Min(cap.MaxNumberOfAntennaSupported, MAX_ANTENNAS)
                        For Each subParameter As Parameter In cap.SubParameters
                            If GetParameterType(subParameter) = ParameterType.ReceiveSensitivityTableEntry Then
                                Dim rx As ReceiveSensitivityTableEntry = CType(subParameter, ReceiveSensitivityTableEntry)
                                mRxSensitivityList.Add(rx.Index, rx.ReceiveSensitivityValue)
                            End If
                        Next
                    Case ParameterType.RegulatoryCapabilities
                        Dim cap As RegulatoryCapabilities = CType(par, RegulatoryCapabilities)
                        For Each subParameter As Parameter In cap.SubParameters
                            If GetParameterType(subParameter) = ParameterType.UHFBandCapabilities Then
                                Dim radio As UHFBandCapabilities = CType(subParameter, UHFBandCapabilities)

                                For Each subSubParameter As Parameter In radio.SubParameters
                                    If GetParameterType(subSubParameter) = ParameterType.TransmitPowerLevelTableEntry Then
                                        Dim tx As TransmitPowerLevelTableEntry = CType(subSubParameter, TransmitPowerLevelTableEntry)
                                        ' Entries from every UHFBandCapabilities parameter are
                                        ' merged into one table keyed by power.
                                        mTxPowerList.Add(tx.Index, tx.TransmitPowerValue)
                                    End If
                                Next
                            End If
                        Next
                    Case Else

                End Select
            Next

            retVal = True
        Else
            Log(LogLevel.Error, MSG_ERR_COMMUNICATING_WITH_READER)
            retVal = False
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Reset reader to factory settings.
    ''' </summary>
    ''' <returns></returns>
    Protected Function ResetDevice() As Boolean
        Dim retVal As Boolean
        ' A reset is followed by deleting all specs. Once the reset succeeds, the returned
        ' value is that of DeleteAllSpecs.
        retVal = Impinj.ResetDevice(mLLRPComm)
        If retVal Then
            retVal = DeleteAllSpecs()
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' In LLRP an id of 0 addresses every AccessSpec and every ROSpec. The result reflects only
    ''' the ROSpec delete, because the AccessSpec result is overwritten.
    ''' </summary>
    Protected Function DeleteAllSpecs() As Boolean
        Dim retVal As Boolean = False
        retVal = Impinj.DeleteAccessSpec(mLLRPComm, 0UI)
        retVal = Impinj.DeleteROSpec(mLLRPComm, 0UI)

        Return retVal
    End Function

    Private Function ConnectLLRPReader(ByVal ReaderId As String) As Boolean
        ' Handlers are attached only when a new LLRPComm is created. Reusing the existing one
        ' closes it first without attaching again, so each handler is registered once per
        ' instance.
        If mLLRPComm Is Nothing Then
            mLLRPComm = New LLRPComm()
            AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf OnRoAccessReportHandler
            AddHandler mLLRPComm.OnReaderEventNotification, AddressOf OnReaderEventNotificationHandler
            AddHandler mLLRPComm.OnKeepAliveMessage, AddressOf OnKeepAliveMessageHandler
        Else
            mLLRPComm.Close()
        End If
        Return mLLRPComm.Connect(ReaderId)
    End Function

    Private Sub SetDisconnected()
        RaiseEvent ConnectionStatusChanged(Me, False)

        If mLLRPComm IsNot Nothing Then
            ' Handlers come off before the reset, so reports and events from the closing
            ' session are not queued.
            RemoveHandler mLLRPComm.OnRoAccessReportReceived, AddressOf OnRoAccessReportHandler
            RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf OnReaderEventNotificationHandler
            RemoveHandler mLLRPComm.OnKeepAliveMessage, AddressOf OnKeepAliveMessageHandler
            If mLLRPComm.IsConnected Then
                ' All specs are deleted before the connection is closed, so the reader is left
                ' without an inventory spec.
                ResetDevice()
                mLLRPComm.Close()
            End If
        End If
        ' This is cleared in all cases, so IsConnected reports False and the next connect
        ' starts from a new LLRPComm with fresh handlers.
        mLLRPComm = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Inventory is stopped by deleting all specs rather than disabling them, so a later start
    ''' must add the spec again, which ProcessInventoryStart does. Returns False when there is
    ''' no live connection.
    ''' </summary>
    Private Function StopROSpec() As Boolean
        Dim retVal As Boolean
        If mLLRPComm Is Nothing Then
            retVal = False
        ElseIf Not mLLRPComm.IsConnected Then
            retVal = False
        Else
            retVal = DeleteAllSpecs()
        End If

        Return retVal
    End Function

    Protected Function SetReaderConfiguration() As Boolean
        Dim retVal As Boolean

        Dim eventNotificationSpec As ReaderEventNotificationSpec = ReaderEventNotificationSpec.NewReaderEventNotificationSpec
        ' Antenna events must be enabled here for OnReaderEventNotificationHandler to receive
        ' antenna disconnects.
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.AntennaEvent, True))
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.GPIEvent, True))
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.GPOEvent, True))
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.HopEvent, True))
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.ReaderExceptionEvent, True))
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.ReportBufferFillWarning, True))
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.ROSpecEvent, True))
        eventNotificationSpec.EventNotificationState.Add(NewNotificationEventType(NotificationEventType.AISpecEvent, True))

        ' set default antenna configuration -- inventory everywhere with max perf.
        Dim txPowerIndex As UInt16 = mTxPowerList.GetTxPowerIndex(DEFAULT_TX_POWER)
        Dim rxSensIndex As UInt16 = mRxSensitivityList.GetRxSensitivityIndex(DEFAULT_RX_SENSITIVITY)
        ' ALL_ANTENNAS sets reader-wide defaults. Per-antenna power and sensitivity are sent
        ' later with each ROSpec.
        Dim antConfig As EPCglobal.LLRP.AntennaConfiguration = EPCglobal.LLRP.AntennaConfiguration.NewAntennaConfiguration(EPCglobal.LLRP.AntennaConfiguration.ALL_ANTENNAS)
        antConfig.RFReceiver.Add(New RFReceiver(1))
        ' Which GetTxPowerIndex overload computed txPowerIndex depends on the type of
        ' DEFAULT_TX_POWER. A Double is snapped to the nearest table entry, while a UInt16
        ' must match exactly or gives &HFFFF.
        antConfig.RFTransmitter.Add(New RFTransmitter(TX_HOP_TABLE_DEFAULT_ID, 1000, txPowerIndex))
        Dim inventoryCmd As New C1G2InventoryCommand(True)
        inventoryCmd.SubParameters.Add(New C1G2RFControl(0, 0))
        inventoryCmd.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))
        inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))
        antConfig.AirProtocolInventoryCommandSettings.Add(inventoryCmd)
        Dim readerConfigMsg As SET_READER_CONFIG = SET_READER_CONFIG.NewSET_READER_CONFIG(0, True)
        readerConfigMsg.SubParameters.Add(eventNotificationSpec)
        readerConfigMsg.SubParameters.Add(antConfig)

        Dim outMsg As Message = Nothing
        Dim error_ As ERROR_MESSAGE = Nothing

        mLLRPComm.SendMessage(Of Message)(readerConfigMsg, outMsg, error_)
        retVal = False

        ' Success requires a SET_READER_CONFIG_RESPONSE with M_Success. A reply of any other
        ' type returns False without a log entry, and SendMessage's result is not consulted.
        If outMsg IsNot Nothing Then
            Dim setReaderConfigurationResponse As SET_READER_CONFIG_RESPONSE = TryCast(outMsg, SET_READER_CONFIG_RESPONSE)
            If setReaderConfigurationResponse IsNot Nothing Then
                If setReaderConfigurationResponse.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    retVal = True
                Else
                    Log(LogLevel.Error, "CALVENEXLib::ConfigDeviceForAccuracy() - SET_READER_CONFIGURATION failed. Error message = {0}", StringFromLLRPStatus(setReaderConfigurationResponse.LLRPStatus))
                End If
            End If
        ElseIf error_ IsNot Nothing Then
            Log(LogLevel.Error, "CabineTRACK.Devices.ReaderRevolution::SetReaderConfiguration - errored sending SET_READER_CONFIGURATION message to device. Deserialization error: {0} ({1}): {2}", _
                CUShort(error_.LLRPStatus.StatusCode), error_.LLRPStatus.StatusCode.ToString(), error_.LLRPStatus.ErrorDescription)
        Else
            Log(LogLevel.Error, NO_HANDLER_FOR_SET_READER_CONFIG_RESPONSE)
        End If
        Return retVal
    End Function

    Protected Function EnableImpinjExtensions() As Boolean
        Dim retVal As Boolean
        Dim enableExtensionsMsg As IMPINJ_ENABLE_EXTENSIONS
        enableExtensionsMsg = IMPINJ_ENABLE_EXTENSIONS.NewIMPINJ_ENABLE_EXTENSIONS(LLRP_MSG_ID_IMPINJ_ENABLE_EXTENSIONS)

        Dim outMsg As Message = Nothing
        Dim error_ As ERROR_MESSAGE = Nothing

        mLLRPComm.SendMessage(Of Message)(enableExtensionsMsg, outMsg, error_)
        retVal = False

        Dim enableExtensionsResponse As IMPINJ_ENABLE_EXTENSIONS_RESPONSE
        ' As in SetReaderConfiguration, only an IMPINJ_ENABLE_EXTENSIONS_RESPONSE with
        ' M_Success counts. A reply of another type returns False without logging.
        If outMsg IsNot Nothing Then
            enableExtensionsResponse = TryCast(outMsg, IMPINJ_ENABLE_EXTENSIONS_RESPONSE)
            If enableExtensionsResponse IsNot Nothing Then
                If enableExtensionsResponse.LLRPStatus.StatusCode = StatusCode.M_Success Then
                    retVal = True
                Else
                    Log(LogLevel.Error, ERR_ENABLE_IMPINJ_EXT_TEMPLATE, StringFromLLRPStatus(enableExtensionsResponse.LLRPStatus))
                End If
            End If
        ElseIf error_ IsNot Nothing Then
            Log(LogLevel.Error, ERR_SENDING_ENABLE_IMPINJ_EXT_TEMPLATE, _
                CUShort(error_.LLRPStatus.StatusCode), error_.LLRPStatus.StatusCode.ToString(), error_.LLRPStatus.ErrorDescription)
        Else
            Log(LogLevel.Error, MSG_NO_HANDLER_IMPINJ_EXT)
        End If
        Return retVal
    End Function

#Region "LLRP Event Callbacks"

    ''' <summary>
    ''' This only queues the report. Tags are processed in ProcessCommand on the thread that
    ''' drains mQueue, and only while continuous inventory is on. A null report is ignored.
    ''' </summary>
    Private Sub OnRoAccessReportHandler(ByVal sender As LLRPComm, ByVal RoAccessReport As RO_ACCESS_REPORT)
        If RoAccessReport IsNot Nothing Then
            mQueue.Enqueue(New ControlMessage(ControlCommands.TagRead, RoAccessReport.TagReportData))
        End If
    End Sub

    ''' <summary>
    ''' Only Antenna_Disconnected produces work. Reconnect events queue nothing; Connected is
    ''' restored only when GetReaderAntennaProperties reads the reader again.
    ''' </summary>
    Private Sub OnReaderEventNotificationHandler(ByVal sender As LLRPComm, ByVal ReaderEvent As ReaderEventNotificationData)
        For Each par As Parameter In ReaderEvent.SubParameters
            Select Case CType(GetParameterType(par), ParameterType)
                Case ParameterType.GPIEvent, ParameterType.ReaderExceptionEvent, ParameterType.ReportBufferLevelWarningEvent, ParameterType.ReportBufferOverflowErrorEvent
                Case ParameterType.ROSpecEvent
                    Dim ros As ROSpecEvent = TryCast(par, ROSpecEvent)
                    If ros IsNot Nothing Then
                        Log(LogLevel.Info, "CabineTRACK.Devices.ReaderRevolution::OnReaderEventNotification() - ROSpecEvent; type = {0}", ros.EventType.ToString())
                    End If
                Case ParameterType.AntennaEvent
                    Dim ae As AntennaEvent = TryCast(par, AntennaEvent)
                    If ae IsNot Nothing Then
                        If ae.EventType = AntennaEventType.Antenna_Disconnected Then
                            mQueue.Enqueue(New ControlMessage(ControlCommands.AntennaFault, ae.AntennaID))
                        End If
                    End If
                Case ParameterType.Def_LLRPCapabilities, ParameterType.Def_TransmitPowerLevelTableEntry, ParameterType.Def_VendorExtension
                Case ParameterType.Def_AirProtocolUHFRFModeTableEntry, ParameterType.Def_C1G2UHFRFModeTableEntry, ParameterType.Def_FrequencyHopTable, ParameterType.Def_FrequencyInformation
                Case ParameterType.HoppingEvent

                Case Else
                    ' I guess we don't care about it.
            End Select
        Next
    End Sub

    Private Sub OnKeepAliveMessageHandler(ByVal sender As LLRPComm)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when mUpdateTimer fires. It only queues a GetReaderStatus
    ''' entry for the worker thread.
    ''' </summary>
    Private Sub PeriodicWatchdogTask(ByVal state As Object)
        mQueue.Enqueue(New ControlMessage(ControlCommands.GetReaderStatus))
    End Sub

#End Region

#End Region

#End Region

#End Region

#End Region

End Class
