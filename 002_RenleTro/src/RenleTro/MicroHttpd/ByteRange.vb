' Parses one HTTP byte-range spec of the form bytes=first-last into a pair of Long bounds, or
' holds a pair given directly. An omitted bound is stored as -1: "bytes=500-" gives First 500 and
' Last -1, while "bytes=-200" gives First -1 and Last 200. Any malformed spec raises
' FormatException.
Option Strict On
Option Explicit On
Imports System.Globalization
Namespace RenleTro.MicroHttpd
    Public Structure ByteRange
        Private ReadOnly _First As Long
        Private ReadOnly _Last As Long
        Public Sub New(RangeSpec As String)
            ' The prefix check is case-sensitive, so "Bytes=0-9" is rejected.
            If Not RangeSpec.StartsWith("bytes=") Then
                Throw New FormatException()
            End If
            RangeSpec = RangeSpec.Substring("bytes=".Length)
            Dim Values As String() = RangeSpec.Split({"-"c})
            ' Exactly one hyphen is allowed, so a multi-range list such as "bytes=0-1,5-6" splits
            ' into three parts and is rejected.
            If Values.Length <> 2 Then
                Throw New FormatException()
            End If
            Dim FirstPart As String = Values(0).Trim()
            Dim SecondPart As String = Values(1).Trim()
            Dim FirstPartShorthand As Boolean = False
            Dim SecondPartShorthand As Boolean = False
            Me._First = 0
            Me._Last = 0
            ' NumberStyles.None admits only digits, so a sign or a comma, as in "1,5", makes Parse
            ' fail. That failure, and overflow, are rethrown below as FormatException.
            Try
                ' Both bounds empty, as in "bytes=-", is rejected.
                If FirstPart.Length = 0 Then
                    If SecondPart.Length = 0 Then
                        Throw New FormatException()
                    End If
                End If
                If FirstPart.Length <> 0 Then
                    If SecondPart.Length = 0 Then
                        Me._First = Long.Parse(FirstPart, NumberStyles.None, CultureInfo.InvariantCulture)
                        ' Here -1 marks the open end, and the shorthand flag keeps the checks
                        ' below from rejecting it.
                        Me._Last = -1
                        SecondPartShorthand = True
                        Exit Try
                    End If
                End If
                If FirstPart.Length = 0 Then
                    If SecondPart.Length <> 0 Then
                        Me._First = -1
                        Me._Last = Long.Parse(SecondPart, NumberStyles.None, CultureInfo.InvariantCulture)
                        FirstPartShorthand = True
                        Exit Try
                    End If
                End If
                If FirstPart.Length <> 0 Then
                    If SecondPart.Length <> 0 Then
                        Me._First = Long.Parse(FirstPart, NumberStyles.None, CultureInfo.InvariantCulture)
                        Me._Last = Long.Parse(SecondPart, NumberStyles.None, CultureInfo.InvariantCulture)
                    End If
                End If
            Catch ex As Exception
                Throw New FormatException()
            End Try
            If Not FirstPartShorthand Then
                If Me._First < 0 Then
                    Throw New FormatException()
                End If
            End If
            If Not SecondPartShorthand Then
                If Me._Last < 0 Then
                    Throw New FormatException()
                End If
            End If
            ' When both bounds are given, a reversed pair such as 9-0 is rejected, while equal
            ' bounds such as 5-5 pass.
            If Not FirstPartShorthand Then
                If Not SecondPartShorthand Then
                    If Me._First > Me._Last Then
                        Throw New FormatException()
                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Stores the bounds as given, without any of the checks the string constructor applies.
        ''' </summary>
        Public Sub New(First As Long, Last As Long)
            Me._First = First
            Me._Last = Last
        End Sub
        ReadOnly Property First As Long
            Get
                Return Me._First
            End Get
        End Property
        ReadOnly Property Last As Long
            Get
                Return Me._Last
            End Get
        End Property
    End Structure
End Namespace
