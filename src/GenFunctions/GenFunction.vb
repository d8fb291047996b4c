Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.Hosting

Namespace GenFunctions

    ''' <summary>
    ''' Helpers shared by the page: the error log, search-word highlighting and exact date parsing.
    ''' </summary>
    Public Class GenFunction

        ''' <summary>
        ''' Appends the message, and the exception's details when there is one, with a time stamp to
        ''' App_Data/ErrorLog.txt under the site root. The two trailing arguments, empty in every
        ''' call, are not written.
        ''' </summary>
        Public Sub AddToLogFile(ByVal Message As String, Optional ByVal ex As Exception = Nothing, Optional ByVal ModuleName As String = "", Optional ByVal UserCode As String = "")
            Dim folder As String = HostingEnvironment.MapPath("~/App_Data")
            Directory.CreateDirectory(folder)
            File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & Message & If(ex Is Nothing, "", Environment.NewLine & ex.ToString()) & Environment.NewLine)
        End Sub

        ''' <summary>
        ''' Wraps each occurrence of Word in Text, whatever its case, in a highlight span. An empty
        ''' word leaves the text as it is. The third argument, empty in every call, is not used.
        ''' </summary>
        Public Shared Function HighlightWord(ByVal Text As String, ByVal Word As String, Optional ByVal Reserved As String = "") As String
            If String.IsNullOrEmpty(Word) Then Return Text
            Return Regex.Replace(Text, Regex.Escape(Word), "<span class='highlight'>$0</span>", RegexOptions.IgnoreCase)
        End Function

        ''' <summary>
        ''' Reads Text in exactly the given format with the invariant culture; False when it does not fit.
        ''' </summary>
        Public Function ConvertToDate(ByVal Text As String, ByRef Value As DateTime, ByVal Format As String) As Boolean
            Return DateTime.TryParseExact(Text, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Value)
        End Function

        Public Function GetDateString(ByVal Value As DateTime, ByVal Format As String) As String
            Return Value.ToString(Format, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
