' Stand-in of the host program's module UP2013Module.ModuleFunc (the host can't be had): the
' error-code suffix that the plug-ins append to their error reports.
Namespace UP2013Module

    Public Module ModuleFunc

        Public Enum ErrorStruct
            ECV
            EED
        End Enum

        Private mErrorCount As Integer

        ''' <summary>"(ECV001)" and so on: the error kind with a running number; withNo False leaves the number out.</summary>
        Public Function AddError(ByVal e As ErrorStruct, Optional ByVal withNo As Boolean = True) As String
            If Not withNo Then Return "(" & e.ToString() & ")"
            mErrorCount += 1
            Return "(" & e.ToString() & mErrorCount.ToString("000") & ")"
        End Function

    End Module

End Namespace
