Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' One address of an e-mail's To, CC or BCC field, with the domain that decides its mail server
''' and the last reply code its RCPT TO got (0 until one comes).
''' </summary>
Public Class Recipient
    Public email As String
    Public domain As String
    Public response As Integer

    Public Sub New(ByVal nEmail As String)
        email = nEmail
        domain = nEmail.Substring(nEmail.LastIndexOf("@") + 1).ToLowerInvariant()
        response = 0
    End Sub

    ''' <summary>
    ''' Splits a To/CC/BCC field at ";" and "," into recipients added to list; "Name &lt;a@b&gt;"
    ''' keeps a@b. Each address is also appended to header as "&lt;a@b&gt;", comma separated, when a
    ''' header is given. With check set, addresses that can't be used (not one "@" between
    ''' non-blank parts) are left out and named in the returned text; otherwise "" is returned.
    ''' </summary>
    Public Shared Function addRecipients(ByVal list As List(Of Recipient), ByVal addresses As String, ByVal header As StringBuilder, ByVal check As Boolean) As String
        Dim errors As New StringBuilder
        If String.IsNullOrEmpty(addresses) Then Return ""

        For Each part As String In addresses.Split(New Char() {";"c, ","c})
            Dim address As String = part.Trim()
            If address.Length = 0 Then Continue For
            Dim lt As Integer = address.LastIndexOf("<")
            If lt >= 0 AndAlso address.EndsWith(">") Then
                address = address.Substring(lt + 1, address.Length - lt - 2).Trim()
            End If

            If check AndAlso Not Regex.IsMatch(address, "^[^@\s<>""]+@[^@\s<>""]+$") Then
                errors.AppendLine(String.Format("Invalid E-mail address ({0}).", part.Trim()))
                Continue For
            End If

            list.Add(New Recipient(address))
            If header IsNot Nothing Then
                If header.Length > 0 Then header.Append(", ")
                header.Append("<").Append(address).Append(">")
            End If
        Next
        Return errors.ToString()
    End Function
End Class
