' Supplies the "ns1:" API namespace prefix and keeps the base class's message trimming unchanged.
Namespace CiscoSpecific.AXL
Public NotInheritable Class SOAPMessageTrimmer8
    Inherits SOAPMessageTrimmer

    Public Overrides ReadOnly Property APINameSpace As String
        Get
            APINameSpace = "ns1:"
        End Get
    End Property

End Class
End Namespace
