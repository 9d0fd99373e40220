Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Helpers every page shares: the log file, the device list and the database reads. Each request
''' creates its own instance, so the constructor does no work; only the log file is shared.
''' </summary>
Public Class CGlobal

    Const LOG_FOLDER As String = "C:\TALVITRALog"
    Private Shared ReadOnly LogLock As New Object

    Private ReadOnly Property ConnectionString() As String
        Get
            Return ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Appends one line to the text file of the category (e.g. TALVITRAWebApp.txt) in the log
    ''' folder that Admin lists. Never throws: it is called from Catch blocks.
    ''' </summary>
    Public Sub Log(ByVal message As String, ByVal category As String, ByVal moduleName As String)
        Try
            SyncLock LogLock
                If Not Directory.Exists(LOG_FOLDER) Then Directory.CreateDirectory(LOG_FOLDER)
                File.AppendAllText(LOG_FOLDER & "\" & category & ".txt",
                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & moduleName & vbTab & message & vbCrLf)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The device types Admin stored in SiteSettings.Modem_PhoneNum (";WFM;WBM", or "TALVITRA/WTR"
    ''' when none was checked); "" when there is none or the read fails.
    ''' </summary>
    Public Function GetDeviceList() As String
        Try
            Using conn As New SqlConnection(ConnectionString)
                conn.Open()
                Dim cmd As New SqlCommand("SELECT TOP 1 Modem_PhoneNum FROM [dbo].[SiteSettings]", conn)
                Dim value As Object = cmd.ExecuteScalar()
                If value Is Nothing OrElse value Is DBNull.Value Then Return ""
                Return CStr(value)
            End Using
        Catch ex As Exception
            Log("GetDeviceList() Error;" & ex.Message, "TALVITRAWebApp", "CGlobal.vb")
            Return ""
        End Try
    End Function

End Class
