Imports System.Threading

Class ThreadHelper
    ''' <summary>
    ''' Pumps window messages while the thread runs so the UI keeps repainting. It returns only
    ''' after the thread ends.
    ''' </summary>
    Friend Shared Sub RunThreadAndPump(thread As Thread)
        thread.Start()
        Do
            Application.DoEvents()
        Loop Until thread.IsAlive = False
    End Sub
End Class
