Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Namespace Common

    Public Class HtmlTools

        Public Enum eDomainStrFormat
            ''' <summary>
            ''' No "www.", with "http://", no trailing slash.
            ''' </summary>
            NoWww_Http_WithoutSlash
        End Enum

        ''' <summary>
        ''' The current request's URL, query included, in the form asked.
        ''' </summary>
        Public Function GetCurrentUrl(ByVal DomainStrFormat As eDomainStrFormat) As String
            Dim Url As Uri = HttpContext.Current.Request.Url
            Dim Host As String = Url.Host
            If Host.StartsWith("www.", StringComparison.OrdinalIgnoreCase) Then Host = Host.Substring(4)
            If Not Url.IsDefaultPort Then Host &= ":" & Url.Port
            Return ("http://" & Host & Url.PathAndQuery).TrimEnd("/"c)
        End Function

        ''' <summary>
        ''' A title made safe for one URL segment: accents dropped, lower case, and every run of
        ''' other characters than letters and digits turned into one "-".
        ''' </summary>
        Public Function FormatForUrlValid(ByVal Text As String) As String
            If String.IsNullOrEmpty(Text) Then Return Text
            Dim Plain As New StringBuilder
            For Each Character As Char In Text.Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(Character) <> UnicodeCategory.NonSpacingMark Then Plain.Append(Character)
            Next
            Return Regex.Replace(Plain.ToString.ToLowerInvariant, "[^a-z0-9]+", "-").Trim("-"c)
        End Function
    End Class

    ''' <summary>
    ''' The browser tools the forum page holds.
    ''' </summary>
    Public Class BrowserTools
    End Class

End Namespace
