Imports System.Threading
Imports System.Runtime.InteropServices

Public Module _Utility

    Public Sub StopDebugging()
        ' Aborting the current thread ends the running macro with a ThreadAbortException, which is
        ' raised again at the end of any Catch block that does not reset the abort.
        Thread.CurrentThread.Abort()
    End Sub

#Region " ReleaseObject "
    ' We want to do everything we can to make sure we release COM objects when uneeded.  
    ' See the ReleaseObject() sub for more information.  
    Private Sub ReleaseIfComObject(ByVal o As Object)
        If Marshal.IsComObject(o) Then
            ' This decrements the runtime wrapper's reference count, so every other reference to
            ' the same wrapper becomes unusable afterwards.
            Marshal.ReleaseComObject(o)
        End If
    End Sub

    '''Releases COM objects and sets them to null in a safe way. Call this on every COM 
    '''object you use when you are done WITHIN the method you use it.  
    '''For more information:
    '''http://support.microsoft.com/kb/317109
    '''http://support.microsoft.com/kb/306022
    '''Never call this on a method paramater or field member.  Please.
    '''Obviously, don't release an object you are not done with.
    Public Sub ReleaseObject(ByVal o As Object)
        ' Failures are swallowed so one bad release never stops the rest of a cleanup sequence. A
        ' Nothing argument makes IsComObject throw, and that is swallowed here too.
        Try
            ReleaseIfComObject(o)
        Catch ex As Exception
        End Try
    End Sub
#End Region
End Module
