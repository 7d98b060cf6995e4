Imports System.IO
Imports System.Runtime.CompilerServices

Friend Class Utf8StringWriter '  this overcomes the problem of losing the utf-8 encoding
    Inherits StringWriter
    ''' <summary>
    ''' StringWriter reports UTF-16, so XML declarations would otherwise claim utf-16.
    ''' </summary>
    Public Overrides ReadOnly Property Encoding As System.Text.Encoding
        Get
            Return System.Text.Encoding.UTF8
        End Get
    End Property
End Class
