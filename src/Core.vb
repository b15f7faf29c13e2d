Imports System.Globalization
Imports System.IO

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Carries data between the page, the business layer and the data layer, and offers exact date
    ''' parsing and a log writer. IndentDTO nests itself: the outer object holds sCount and the list
    ''' of entries, and each entry names one outlet or station with its dates.
    ''' </summary>
    Public Class HospitalSettingsDto
        Public Property CentralStore As String
    End Class

    Public Class IndentDTO
        Public Property OutorStoreCode As String
        Public Property sType As String
        Public Property openingdate As DateTime
        Public Property processdate As DateTime
        Public Property lastprocceddate As DateTime
        Public Property MhCode As String
        Public Property sCount As String
        Public Property MonthlyStockProcessList As List(Of IndentDTO)
    End Class

    Public Class UserRightsDto
        Public Property Add As Boolean
    End Class

    Public Class GenFunction
        ''' <summary>Parses Text in exactly the given Format.</summary>
        Public Function ConvertToDate(ByVal Text As String, ByRef Value As DateTime, ByVal Format As String) As Boolean
            ' DateTimeStyles.None rejects surrounding spaces; on failure Value becomes
            ' DateTime.MinValue and False is returned.
            Return DateTime.TryParseExact(Text, Format, CultureInfo.InvariantCulture, DateTimeStyles.None, Value)
        End Function

        ''' <summary>Appends a dated line to App_Data/App.log in the application's folder.</summary>
        Public Sub AddToLogFile(ByVal Message As String, ByVal PageName As String, ByVal MethodName As String, ByVal ex As Exception)
            Dim LogFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data")
            ' Creating an existing folder does nothing, so every call can do this first.
            Directory.CreateDirectory(LogFolder)
            ' Only the timestamp and Message are written.
            File.AppendAllText(Path.Combine(LogFolder, "App.log"), Now.ToString("yyyy-MM-dd HH:mm:ss ") & Message & Environment.NewLine)
        End Sub
    End Class

End Namespace
