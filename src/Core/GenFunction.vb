Imports System.Configuration
Imports System.Globalization
Imports System.IO

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>The page's common functions: session check, error log and date text.</summary>
    Public Class GenFunction

        ''' <summary>Throws when no hospital is signed in, so that the caller loads no patient data.</summary>
        Public Sub CheckSession()
            If Len(HttpContext.Current.Session("HoCode")) = 0 Then
                Throw New Exception("Session expired: no hospital is signed in.")
            End If
        End Sub

        ''' <summary>Appends the message and the exception, with its stack, to the log file that the LogFile setting names.</summary>
        Public Sub AddToLogFile(strMessage As String, ex As Exception, strUserCode As String, strPage As String)
            Dim strPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("LogFile"))
            Directory.CreateDirectory(Path.GetDirectoryName(strPath))
            File.AppendAllText(strPath, Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " " & strUserCode & " " & strPage & " " &
                               strMessage & Environment.NewLine & ex.ToString() & Environment.NewLine)
        End Sub

        Public Function GetDateString(objDate As Object, strFormat As String) As String
            Return CDate(objDate).ToString(strFormat, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Parses strDate exactly in strFormat into datValue; False, with datValue unset, when it does not fit.</summary>
        Public Function ConvertToDate(strDate As String, ByRef datValue As Date, strFormat As String) As Boolean
            Return Date.TryParseExact(strDate, strFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, datValue)
        End Function

    End Class

End Namespace
