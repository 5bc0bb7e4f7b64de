''' <summary>
''' Checks GetXMLData against small literal documents. Attributes are ignored, the third argument
''' skips earlier matches, and a missing or empty element gives an empty string.
''' </summary>
Public Class GetXMLDataTests

    <Theory>
    <InlineData("<r><a>1</a></r>", "a", 0, "1")>
    <InlineData("<r><a id=""7"">1</a></r>", "a", 0, "1")>
    <InlineData("<r><a>1</a><a>2</a><a>3</a></r>", "a", 2, "3")>
    <InlineData("<r><a>1</a></r>", "b", 0, "")>
    <InlineData("<r><a/></r>", "a", 0, "")>
    Public Sub ReadsAnElementsText(ByVal xml As String, ByVal element As String, ByVal skip As Integer, ByVal expected As String)
        Dim fb As New FacebookRestClient("key", "secret")
        Assert.Equal(expected, fb.GetXMLData(xml, element, skip))
    End Sub

End Class
