' Holds module-wide shared state and a helper that sets any header on an HttpWebRequest by name.
' SetRawHeader fills a shared, case-insensitive map from restricted header names to request
' properties. It then either assigns the value through the mapped property, parsed to that
' property's type, or writes it into the Headers collection.
Imports System.Net
Module modMain
    Public K As Konnector = Nothing
    Public Xengine As Object = Nothing
    ''' <summary>
    ''' Keys ignore case, so "content-type" finds the Content-Type entry. Every call refills the map
    ''' with the same entries, which only overwrites existing ones.
    ''' </summary>
    Private HeaderProperties As Dictionary(Of String, Reflection.PropertyInfo) _
        = New Dictionary(Of String, System.Reflection.PropertyInfo)(StringComparer.OrdinalIgnoreCase)

    Public Sub SetRawHeader(request As HttpWebRequest, ByVal name As String, ByVal value As String)
        ' HttpWebRequest rejects these restricted headers in its Headers collection. Each that has
        ' a request property of the same name without hyphens goes through it, e.g. Content-Length
        ' becomes ContentLength.
        Dim headers() As String = {"Accept", "Connection", "Content-Length", "Content-Type", _
           "Date", "Expect", "Host", "If-Modified-Since", "Keep-Alive", "Proxy-Connection", _
           "Range", "Referer", "Transfer-Encoding", "User-Agent"}
        Dim tpRequest As Type = GetType(HttpWebRequest)
        For Each header As String In headers
            Dim propertyName As String = header.Replace("-", "")
            Dim hInfo As System.Reflection.PropertyInfo = tpRequest.GetProperty(propertyName)
            ' A header with no property of the matching name is left out of the map, so it falls
            ' through to the Headers collection.
            If hInfo IsNot Nothing Then HeaderProperties(header) = hInfo
        Next
        If HeaderProperties.ContainsKey(name) Then
            Dim hInfo As System.Reflection.PropertyInfo = HeaderProperties(name)
            ' The text is parsed to the property's type, and bad text makes Parse throw. For
            ' example, Keep-Alive "true" becomes Boolean True on KeepAlive, and Content-Length
            ' "42" becomes Long 42 on ContentLength.
            If hInfo.PropertyType() Is GetType(DateTime) Then
                hInfo.SetValue(request, DateTime.Parse(value), Nothing)
            ElseIf hInfo.PropertyType() Is GetType(Boolean) Then
                hInfo.SetValue(request, Boolean.Parse(value), Nothing)
            ElseIf hInfo.PropertyType() Is GetType(Long) Then
                hInfo.SetValue(request, Long.Parse(value), Nothing)
            Else
                hInfo.SetValue(request, value, Nothing)
            End If
        Else
            ' Custom header names and restricted names with no matching property both land here.
            request.Headers(name) = value
        End If
    End Sub
End Module
