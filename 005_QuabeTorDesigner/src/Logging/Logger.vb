Imports System.IO
Imports System.Reflection

Namespace Logging

    ''' <summary>
    ''' Writes to a single log file in a Logs folder beside the executing assembly.
    ''' </summary>
    Public Class Logger

#Region "Constants"

        ''' <summary>
        ''' Used both in the file name, "Designer-Latest.txt", and as the second tab-separated
        ''' column of each line.
        ''' </summary>
        Private Shared ReadOnly ComponentName As String = "Designer"

#End Region

#Region "Properties"

        ''' <summary>
        ''' Set only once, by the shared constructor.
        ''' </summary>
        Private Shared ReadOnly LogFile As String = String.Empty

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Runs once, before the first use of Logger. If it fails, for example because the folder
        ''' cannot be created, each later use throws a TypeInitializationException.
        ''' </summary>
        Shared Sub New()

            ' Initialize the logging directory path.
            Dim loggingDirectoryPath As String = Path.Combine(New FileInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).Directory.FullName, "Logs")

            ' Create the logging directory if not existing.
            If Not System.IO.Directory.Exists(loggingDirectoryPath) Then System.IO.Directory.CreateDirectory(loggingDirectoryPath)

            ' Initializes the logging path 
            LogFile = Path.Combine(loggingDirectoryPath, String.Format("{0}-Latest.txt", ComponentName))

            ' Clear the previous log file, if existing.
            If File.Exists(LogFile) Then
                ' Deleting the file means each process start begins with an empty log.
                File.Delete(LogFile)
            End If

        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Writes an Exception message to the log file.
        ''' </summary>
        ''' <param name="pMessage"></param>
        ''' <param name="pException"></param>
        ''' <remarks></remarks>
        Friend Shared Sub WriteToLog(pMessage As String, pException As Exception)

            ' Initialize the message containing the exception data.
            Dim exceptionMessage = pException.ToString
            If pException.InnerException IsNot Nothing Then
                exceptionMessage = String.Format("{0} (InnerException: {1})", exceptionMessage, pException.InnerException)
            End If

            ' Write both the provided message and the exception message
            ' to the log.
            WriteToLog($"{pMessage}{vbTab}{exceptionMessage}")

        End Sub

        ''' <summary>
        ''' Writes a message to the log file.
        ''' </summary>
        ''' <param name="pMessage"></param>
        ''' <remarks></remarks>
        Friend Shared Sub WriteToLog(pMessage As String)

            ' Avoid multiple lines to messages.
            pMessage = pMessage.Replace(Environment.NewLine, ", ")

            ' Append the message to the log file.
            File.AppendAllText(LogFile, $"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")}{vbTab}{ComponentName}{vbTab}{pMessage}{Environment.NewLine}")

        End Sub

#End Region

    End Class

End Namespace
