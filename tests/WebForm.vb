Imports System.Net
Imports System.Text.RegularExpressions

' The VB web tests' one view of a page's form (linked by 004, 007 and 013): the fields a browser posts, and changes to them.
Public Module WebForm
    Private Function Attr(tag As String, name As String) As String
        Dim m = Regex.Match(tag, "\s" & name & "=""([^""]*)""")
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(1).Value), Nothing)
    End Function

    ''' <summary>The fields a browser posts for this page: enabled inputs, checked boxes, selected options; changed by
    ''' <paramref name="changes"/> (Nothing drops a field).</summary>
    Public Function Fields(html As String, Optional changes As Dictionary(Of String, String) = Nothing) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input\b[^>]*>")
            Dim tag = m.Value, name = Attr(tag, "name"), type = If(Attr(tag, "type"), "text")
            If name Is Nothing OrElse tag.Contains(" disabled=") OrElse type = "submit" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not tag.Contains(" checked=") Then Continue For
            f(name) = If(Attr(tag, "value"), If(type = "checkbox", "on", ""))
        Next
        For Each m As Match In Regex.Matches(html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.Singleline)
            If m.Groups(1).Value.Contains(" disabled=") Then Continue For
            Dim options = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>")
            If options.Count = 0 Then Continue For
            Dim chosen = options(0).Value
            For Each o As Match In options
                If o.Value.Contains(" selected=") Then chosen = o.Value
            Next
            f(Attr(m.Groups(1).Value, "name")) = Attr(chosen, "value")
        Next
        If changes IsNot Nothing Then
            For Each kv In changes
                If kv.Value Is Nothing Then f.Remove(kv.Key) Else f(kv.Key) = kv.Value
            Next
        End If
        Return f
    End Function

    ''' <summary>Field changes given as name, value, name, value...</summary>
    Public Function Change(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function
End Module
