Imports System.Text.RegularExpressions

Namespace CiscoSpecific.AXL
''' <summary>
''' Removes the elements of the API namespace prefix that carry no value from an AXL SOAP message.
''' </summary>
Public MustInherit Class SOAPMessageTrimmer

    Public MustOverride ReadOnly Property APINameSpace As String

    ''' <summary>
    ''' Drops every empty element of the APINameSpace prefix (<c>&lt;ns1:x/&gt;</c>,
    ''' <c>&lt;ns1:x /&gt;</c>, <c>&lt;ns1:x&gt;&lt;/ns1:x&gt;</c>), repeating until none is left, so
    ''' a parent that held only empty elements goes too. Nothing or an empty message is returned as
    ''' given.
    ''' </summary>
    Public Overridable Function TrimMessage(SOAPMessage As String) As String
        If String.IsNullOrEmpty(SOAPMessage) Then Return SOAPMessage

        Dim prefix = Regex.Escape(APINameSpace)
        Dim emptyElement = New Regex("<" + prefix + "([\w.\-]+)\s*/>|<" + prefix + "([\w.\-]+)></" + prefix + "\2>")
        Dim trimmed = SOAPMessage

        Do
            SOAPMessage = trimmed
            trimmed = emptyElement.Replace(SOAPMessage, "")
        Loop Until trimmed = SOAPMessage

        Return trimmed
    End Function

End Class
End Namespace
