Namespace Global.LibLorbeto.Globals
    Public Module modGlobals
        ''' <summary>
        ''' The error log. Each entry is written as one line to System.Diagnostics.Trace.
        ''' </summary>
        Public Class cLog
            Public Shared Sub Add(ByVal Text As String)
                Trace.WriteLine(Text)
            End Sub

            Public Shared Sub AddAction(ByVal ex As Exception, ByVal Method As Reflection.MethodBase)
                Add(Method.DeclaringType.Name & "." & Method.Name & ": " & ex.Message)
            End Sub
        End Class
    End Module
End Namespace
