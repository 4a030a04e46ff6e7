Namespace RenleTro.RFID.EPCglobal.TDS

	''' <summary>
	''' The one registry of tag factories. RegisterTagFactory, RegisterSubFactory,
	''' NonEPCTag.RegisterSubFactory and Instance.AddSubFactory all add to it. A PC word with EPC
	''' words, a URI or a tag hex becomes the tag of the first registered factory that takes it
	''' (a factory that throws or returns Nothing does not), or Nothing when none does.
	''' </summary>
	<CLSCompliant(False)>
	Public Class NonEPCTagFactory

		Private Shared ReadOnly mInstance As New NonEPCTagFactory()

		Private ReadOnly mSubFactories As New List(Of NonEPCTagSubFactory)

		Protected Sub New()
		End Sub

		Public Shared ReadOnly Property Instance() As NonEPCTagFactory
			Get
				Return mInstance
			End Get
		End Property

		Public Shared Sub RegisterTagFactory(ByVal SubFactory As NonEPCTagSubFactory)
			Instance.AddSubFactory(SubFactory)
		End Sub

		Public Shared Sub RegisterSubFactory(ByVal SubFactory As NonEPCTagSubFactory)
			Instance.AddSubFactory(SubFactory)
		End Sub

		''' <summary>Adds the factory once; a factory already registered is ignored.</summary>
		Public Sub AddSubFactory(ByVal SubFactory As NonEPCTagSubFactory)
			SyncLock mSubFactories
				If Not mSubFactories.Contains(SubFactory) Then mSubFactories.Add(SubFactory)
			End SyncLock
		End Sub

		Private Function SubFactories() As NonEPCTagSubFactory()
			SyncLock mSubFactories
				Return mSubFactories.ToArray()
			End SyncLock
		End Function

		''' <summary>
		''' Decodes a PC word and its EPC words (as a reader reports them). Nothing unless the PC
		''' marks a non-EPC tag whose length equals the number of EPC words and a factory for its AFI
		''' takes the data.
		''' </summary>
		Public Function TagFromData(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
			If EPCData Is Nothing OrElse Not NonEPCTag.IsNonEPCTag(Gen2PC) OrElse EPCData.Length <> (Gen2PC >> 11) Then Return Nothing
			Dim afi As Byte = NonEPCTag.PCToAFI(Gen2PC)
			For Each f As NonEPCTagSubFactory In SubFactories()
				Try
					If f.IsValidAFI(afi) Then
						Dim tag As NonEPCTag = f.Create(Gen2PC, EPCData)
						If tag IsNot Nothing Then Return tag
					End If
				Catch ex As Exception
					' This factory does not take the data; try the next one.
				End Try
			Next
			Return Nothing
		End Function

		Public Function TagFromUri(ByVal Uri As String) As NonEPCTag
			If String.IsNullOrEmpty(Uri) Then Return Nothing
			For Each f As NonEPCTagSubFactory In SubFactories()
				Try
					If f.IsValidTagEncoding(Uri) Then
						Dim tag As NonEPCTag = f.ParseTagEncodingUri(Uri)
						If tag IsNot Nothing Then Return tag
					End If
				Catch ex As Exception
					' Not a valid URI of this kind; try the next factory.
				End Try
			Next
			Return Nothing
		End Function

		''' <summary>Decodes tag hex, "PPPP:EEEE…" or "PPPPEEEE…" (PC word, then EPC words).</summary>
		Public Function TagFromHex(ByVal TagHex As String) As NonEPCTag
			If TagHex Is Nothing Then Return Nothing
			Dim text As String = TagHex.Trim().Replace(TDSUtils.PcBitIdentifier, "")
			If text.Length < 4 OrElse text.Length Mod 4 <> 0 Then Return Nothing
			Dim words(text.Length \ 4 - 1) As UInt16
			For i As Integer = 0 To words.Length - 1
				If Not UInt16.TryParse(text.Substring(4 * i, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, words(i)) Then Return Nothing
			Next
			Return TagFromData(words(0), words.Skip(1).ToArray())
		End Function

	End Class

End Namespace
