' Stand-in for the host program's common services: log, trace and message box write to the console.
Namespace common

    Public Class Log
        Public Class Debug
            Public Shared Sub Exception(ByVal iText As String, ByVal iEx As Exception)
                Console.Error.WriteLine(iText & ": " & iEx.Message)
            End Sub
        End Class

        Public Class Trace
            Public Shared Sub Exception(ByVal iEx As Exception, ByVal iText As String)
                Console.Error.WriteLine(iText & ": " & iEx.Message)
            End Sub

            Public Shared Sub Assert(ByVal iCondition As Boolean, ByVal iText As String)
                If Not iCondition Then Console.Error.WriteLine(iText)
            End Sub
        End Class
    End Class

    Public Class Message
        Public Shared Function MsgBox(ByVal iText As String, ByVal iStyle As MsgBoxStyle, ByVal iTitle As Object) As MsgBoxResult
            Console.Error.WriteLine(iText)
            Return MsgBoxResult.Ok
        End Function
    End Class

    Public Class BExTrace
        Public Shared Sub WriteLine(ByVal iLevel As TraceLevel, ByVal ParamArray iTexts() As String)
            System.Diagnostics.Trace.WriteLine(String.Concat(iTexts), iLevel.ToString)
        End Sub
    End Class

End Namespace

Namespace common.BExXMLServices

    Public Class BExXMLDoc
        Inherits XmlDocument

        Public Function ToIndentString() As String
            Return XDocument.Parse(OuterXml).ToString
        End Function
    End Class

End Namespace
