''' <summary>
''' Runs item maintenance through the host factory with a scripted designer and checks that the
''' template XML changes only after an OK answer. The nested designer counts its calls and returns a
''' set answer or throws when none is set. The single test installs it through the shared static
''' field on the report-item host factory and steps through its states in a fixed order. After OK,
''' the test checks that new data providers were injected for the !NEW bindings, that references
''' were rewritten and that the data sources were dropped. It also checks that an item from a
''' document that is no registered template is left as it is.
''' </summary>
Public Class MaintainItemTests

    Private Class Designer
        Implements IWADHostedForm

        ''' <summary>
        ''' Nothing makes MaintainItem throw, so the test can check that an exception from the
        ''' designer ends as Cancel.
        ''' </summary>
        Public Answer As EnumMaintainItemRc?
        Public Calls As Integer

        Public Function MaintainItem(ByVal iItemTagNode As XmlElement, ByVal iLibItemTagNode As XmlElement, ByVal iServicesProvider As IWADHostServicesProvider, Optional ByVal iIsLibItem As Boolean = False) As EnumMaintainItemRc Implements IWADHostedForm.MaintainItem
            Calls += 1
            If Answer Is Nothing Then Throw New InvalidOperationException
            Return Answer.Value
        End Function
    End Class

    ''' <summary>
    ''' DP_1 already exists, so new providers need other names. The first two bindings ask for a new
    ''' provider, one with a query source and one with no source, and the third points at DP_1. The
    ''' query name holds escaped characters so that the test can check they survive the copy.
    ''' </summary>
    Private Const Template As String = "<bi:template xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp'><bi:data_provider name='DP_1'/>" &
        "<bi:item name='ITEM_1'><bi:param name='REPORT_DATA_BINDING_LIST'>" &
        "<bi:param name='REPORT_DATA_BINDING'><bi:param name='DATA_PROVIDER_REF' value='!NEW'/><bi:param name='REPORT_DATA_SOURCE' value='QUERY'><bi:param name='QUERY' value='Q&amp;&apos;SALES'/></bi:param></bi:param>" &
        "<bi:param name='REPORT_DATA_BINDING'><bi:param name='DATA_PROVIDER_REF' value='!NEW'/></bi:param>" &
        "<bi:param name='REPORT_DATA_BINDING'><bi:param name='DATA_PROVIDER_REF' value='DP_1'/><bi:param name='REPORT_DATA_SOURCE' value='QUERY'/></bi:param>" &
        "</bi:param></bi:item></bi:template>"

    ' One test, since the designer that MaintainItem loads first stays for the whole run.
    <Fact>
    Public Sub MaintainItemInjectsDataProvidersOnlyWhenTheDesignerAnswersOK()
        Dim lDoc As New XmlDocument
        lDoc.LoadXml(Template)
        Dim lBefore = lDoc.OuterXml
        ' The constructor registers the template and makes it the current one; without that, the
        ' document would count as not open.
        Dim lTemplate As New pageobjects.WebTemplate(lDoc)
        Dim lItem As XmlElement = lDoc.SelectSingleNode("//*[@name='ITEM_1']")
        ' The lambda captures the variable lItem, not its value, so reassigning lItem later
        ' redirects the call.
        Dim Maintain = Function() WADHostFactory.obtainInterface().MaintainItem(lItem, Nothing, Nothing)
        Dim Values = Function(iPath As String) lDoc.SelectNodes(iPath, wadconst.BINamespaceManager.xmlnsmgr).Cast(Of XmlNode).Select(Function(n) n.Value)

        ' Not installed, then installed: the next call loads it. Cancel and throw change nothing.
        RDHost.WADRDHostFactory.Designer = Nothing
        Assert.Equal(EnumMaintainItemRc.Cancel, Maintain())
        Dim lDesigner As New Designer With {.Answer = EnumMaintainItemRc.Cancel}
        RDHost.WADRDHostFactory.Designer = lDesigner
        Assert.Equal(EnumMaintainItemRc.Cancel, Maintain())
        Assert.Equal(1, lDesigner.Calls)
        ' The call count rising to 2 shows that the designer was reached and that its exception
        ' was reported as Cancel.
        lDesigner.Answer = Nothing
        Assert.Equal(EnumMaintainItemRc.Cancel, Maintain())
        Assert.Equal(2, lDesigner.Calls)
        Assert.Equal(lBefore, lDoc.OuterXml)

        lDesigner.Answer = EnumMaintainItemRc.OK
        Assert.Equal(EnumMaintainItemRc.OK, Maintain())
        Const Provider As String = "/*/bi:data_provider[@type='QUERY_VIEW_DATA_PROVIDER']"
        ' The attribute values of both injected providers are listed in document order. The first
        ' carries the query from its binding, unescaped, and the second carries only %NV%
        ' placeholders.
        Assert.Equal({"INITIAL_STATE", "QUERY", "QUERY", "Q&'SALES", "INITIAL_STATE", "%NV%", "%NV%", "%NV%"}, Values(Provider & "/bi:param//@*"))
        Dim lNames = Values(Provider & "/@name").ToList
        ' Both !NEW references now name the new providers in order, and the existing DP_1
        ' reference is unchanged.
        Assert.Equal(lNames.Append("DP_1"), Values("//bi:param[@name='DATA_PROVIDER_REF']/@value"))
        For Each lName In lNames
            ' Each generated name must occur once, so it cannot clash with DP_1 or with the other
            ' new provider.
            Assert.Single(lDoc.SelectNodes("//*[@name='" & lName & "']"))
        Next
        ' Values yields one entry per node, so an empty result means that every REPORT_DATA_SOURCE
        ' param was removed.
        Assert.Empty(Values("//bi:param[@name='REPORT_DATA_SOURCE']"))

        ' An item of a document that is no open template.
        Dim lOther As New XmlDocument
        lOther.LoadXml(Template)
        lItem = lOther.SelectSingleNode("//*[@name='ITEM_1']")
        ' The call still answers OK, but nothing is written into a document that has no registered
        ' template.
        Assert.Equal(EnumMaintainItemRc.OK, Maintain())
        Assert.Equal(lBefore, lOther.OuterXml)
    End Sub

End Class
