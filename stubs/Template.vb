' Stand-in for the host program's web template model and its helpers on template XML.
Namespace wad.wadconst

    Public Class BINamespaceManager
        Public Shared ReadOnly xmlnsmgr As New XmlNamespaceManager(New NameTable)

        Shared Sub New()
            xmlnsmgr.AddNamespace("bi", "http://xml.sap.com/2005/01/bi/wad/bisp")
        End Sub
    End Class

End Namespace

Namespace wad.WADServices

    Public Class WADsBIXDoc
        Enum EnumNameType
            DataProvider
        End Enum

        ' The first of DP_1, DP_2, ... that no element of the document carries as its name.
        Public Shared Function GenerateInitialName(ByVal iDoc As XmlDocument, ByVal iType As EnumNameType, ByVal iContext As Object) As String
            Dim lNumber As Integer = 1
            While iDoc.SelectSingleNode("//*[@name='DP_" & lNumber & "']") IsNot Nothing
                lNumber += 1
            End While
            Return "DP_" & lNumber
        End Function

        Public Class Simple
            Public Shared Function getParameterValueOrDefault(ByVal iElement As XmlElement, ByVal iPath As String, ByVal iDefault As String) As String
                For Each lName As String In iPath.Split("/"c)
                    iElement = iElement.SelectSingleNode("bi:param[@name='" & lName & "']", wadconst.BINamespaceManager.xmlnsmgr)
                    If iElement Is Nothing Then Return iDefault
                Next
                Return iElement.GetAttribute("value")
            End Function

            Public Shared Sub setParameter(ByVal iElement As XmlElement, ByVal iName As String, ByVal iValue As String)
                DirectCast(iElement.SelectSingleNode("bi:param[@name='" & iName & "']", wadconst.BINamespaceManager.xmlnsmgr), XmlElement).SetAttribute("value", iValue)
            End Sub
        End Class
    End Class

End Namespace

Namespace wad.pageobjects

    Public Interface IWebTemplateControllerCalls
        Sub AnnounceNewDataprovider(ByVal iDataProvider As XmlElement)
    End Interface

    ' The template that the host has open; a new one becomes the current one.
    Public Class WebTemplate
        Implements IWebTemplateControllerCalls

        Public ReadOnly Document As XmlDocument
        Public ReadOnly TransActionOperationLock As New Object

        Public Sub New(ByVal iDocument As XmlDocument)
            Document = iDocument
            WebTemplateFactory.Templates.Add(Me)
            WebTemplateFactory.CurTemplate = Me
        End Sub

        Public Function InjectMDItem(ByVal iElement As XmlElement) As XmlElement
            Return Document.DocumentElement.AppendChild(Document.ImportNode(iElement, True))
        End Function

        Public Sub TouchItemTagNode(ByVal iName As String)
            Console.WriteLine("Item changed: " & iName)
        End Sub

        Public Sub AnnounceNewDataprovider(ByVal iDataProvider As XmlElement) Implements IWebTemplateControllerCalls.AnnounceNewDataprovider
            Console.WriteLine("New data provider: " & iDataProvider.GetAttribute("name"))
        End Sub
    End Class

    Public Class WebTemplateFactory
        Public Shared CurTemplate As WebTemplate
        Friend Shared ReadOnly Templates As New List(Of WebTemplate)

        Public Shared Function FindTemplateByOwnerDocument(ByVal iNode As XmlNode) As WebTemplate
            Return Templates.Find(Function(t) t.Document Is iNode.OwnerDocument)
        End Function
    End Class

End Namespace
