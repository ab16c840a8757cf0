Namespace CiscoSpecific.AXL
Public NotInheritable Class SOAPMessageTrimmer10
    Inherits SOAPMessageTrimmer

    Public Overrides ReadOnly Property APINameSpace As String
        Get
            APINameSpace = "ns1:"
        End Get
    End Property

    ''' <summary>
    ''' Any input, including Nothing or an empty string, is returned exactly as given, with no
    ''' checks.
    ''' </summary>
    Public Overrides Function TrimMessage(SOAPMessage As String) As String
        'This is the 10.0 version so nothing is trimmed - all elements will be included
        TrimMessage = SOAPMessage
    End Function

End Class
End Namespace
