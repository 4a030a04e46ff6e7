Imports System.IO
Imports System.Text

''' <summary>Implements a TextWriter for writing information to a string. A StringWriter supports specified encodings. The information is stored in an underlying StringBuilder.</summary>
Public Class StringWriterWithEncoding
    Inherits StringWriter

    Protected mStringBuilder As StringBuilder
    Protected mEncoding As Encoding

    ''' <summary>Initializes a new instance of the StringWriterWithEncoding class with Encoding.Default encoding.</summary>
    Sub New()
        Me.New(New StringBuilder, Encoding.Default)
    End Sub

    ''' <summary>Initializes a new instance of the StringWriterWithEncoding class using Encoding.Default encoding that writes to the specified StringBuilder.</summary>
    ''' <param name="sb">The String Builder to write to.</param>
    Sub New(ByVal sb As StringBuilder)
        Me.New(sb, Encoding.Default)
    End Sub

    ''' <summary>Initializes a new instance of the StringWriterWithEncoding class with the specified Encoding.</summary>
    ''' <param name="Encoding">An encoding object.</param>
    Sub New(ByVal Encoding As Encoding)
        Me.New(New StringBuilder, Encoding)
    End Sub

    ''' <summary>Initializes a new instance of the StringWriterWithEncoding class that writes to the specified StringBuilder and has the specified Encoding.</summary>
    ''' <param name="StringBuilder">The String Builder to write to.</param>
    ''' <param name="Encoding">An encoding object.</param>
    Sub New(ByVal StringBuilder As StringBuilder, ByVal Encoding As Encoding)
        MyBase.New(StringBuilder)
        mStringBuilder = StringBuilder
        mEncoding = Encoding
    End Sub

    ''' <summary>Gets the underlying StringBuilder.</summary>
    Public ReadOnly Property StringBuilder As StringBuilder
        Get
            Return mStringBuilder
        End Get
    End Property

    ''' <summary>Returns the underlying StringBuilder content as a string.</summary>
    Public ReadOnly Property Text As String
        Get
            Return mStringBuilder.ToString
        End Get
    End Property

    ''' <summary>Gets the Encoding in which the output is written.</summary>
    Public Overrides ReadOnly Property Encoding As System.Text.Encoding
        Get
            Return mEncoding
        End Get
    End Property

End Class
