Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The reader licence, kept in ReaderLicense.xml. A new instance licenses no reader.
''' </summary>
<Serializable()>
Public Class License
    Public LicensedReaders As New List(Of ReaderLicense)
End Class

''' <summary>
''' One licence entry. Its key is a one-way hash of the licensed serial number, the serial
''' number the reader reports and the entry's ID, so it matches only on that reader.
''' </summary>
<Serializable()>
Public Class ReaderLicense
    Public SerialNumber As String
    Public ID As String
    Public LicenseKey As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Until the reader has reported its serial number there is no key.
    ''' </summary>
    Public Sub New(SerialNumber As String, ReaderSerialNumber As String, ID As String)
        Me.SerialNumber = SerialNumber
        Me.ID = ID

        If (ReaderSerialNumber IsNot Nothing) Then
            Using Sha As SHA256 = SHA256.Create()
                Dim Hash() As Byte = Sha.ComputeHash(Encoding.UTF8.GetBytes(String.Join(vbLf, SerialNumber, ReaderSerialNumber, ID)))
                LicenseKey = BitConverter.ToString(Hash).Replace("-", "")
            End Using
        End If
    End Sub
End Class
