' Opens the item maintenance form for a web template item by handing the item's XML to an external
' designer interface, which is loaded on first use and kept in shared fields. The interface is
' fetched lazily on the first MaintainItem call, and that call runs while the template's
' transaction lock is held. After a successful edit, every data binding marked with the reference
' '!NEW' gets a query-view data provider created and injected into the template. The item is then
' touched, and the temporary data-source parameters are stripped from its bindings.
Imports System.Xml
Imports com.sap.bi.et.common.BExXMLServices
Imports com.sap.bi.et.common
Imports com.sap.bi.et.wad.pageobjects
Imports com.sap.bi.et.wad.wadconst

Public Class WADHostFactory
    Implements hosted.IWADHostedForm

    ''' <summary>
    ''' Shared by all instances, so every WADHostFactory delegates to the same loaded interface.
    ''' </summary>
    Private Shared smRIDInterface As hosted.IWADHostedForm
    Private Shared sSingleInstance As WADHostFactory
    Private Shared mInitialized As Boolean = False

    ''' <summary>
    ''' The flag is set only when obtainInterface returns without throwing, so a thrown exception
    ''' leaves it False and the next MaintainItem tries again. If Nothing is returned, the flag
    ''' becomes True and every later call shows the message and cancels.
    ''' </summary>
    Private Shared Sub LoadOnce()
        Try
            smRIDInterface = RDHost.WADRDHostFactory.obtainInterface
            mInitialized = True
        Catch ex As Exception
            Log.Debug.Exception("Contract Violation of DLL RIDLoader", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each call creates a new instance and overwrites sSingleInstance; instances still behave
    ''' alike because their working state is shared.
    ''' </summary>
    Public Shared Function obtainInterface() As hosted.IWADHostedForm
        sSingleInstance = New WADHostFactory
        Return sSingleInstance
    End Function

    Public Function MaintainItem(ByVal iItemTagNode As System.Xml.XmlElement, ByVal iLibItemTagNode As System.Xml.XmlElement, ByVal iServicesProvider As com.sap.bi.et.wad.hosted.IWADHostServicesProvider, Optional ByVal iIsLibItem As Boolean = False) As com.sap.bi.et.wad.hosted.IWADHostedForm.EnumMaintainItemRc Implements com.sap.bi.et.wad.hosted.IWADHostedForm.MaintainItem
        If Not mInitialized Then
            LoadOnce()
        End If
        If smRIDInterface Is Nothing Then
            Message.MsgBox("Report Item Designer not available", MsgBoxStyle.OkOnly, Nothing)
            Return hosted.IWADHostedForm.EnumMaintainItemRc.Cancel
        End If
        Try
            Dim lRC As hosted.IWADHostedForm.EnumMaintainItemRc
            ' Serializes the external edit with other work that takes the current template's
            ' transaction lock.
            SyncLock pageobjects.WebTemplateFactory.CurTemplate.TransActionOperationLock
                lRC = smRIDInterface.MaintainItem(iItemTagNode, iLibItemTagNode, iServicesProvider, iIsLibItem)
            End SyncLock
            ' A Cancel result returns before any data provider is created, so nothing is injected
            ' for that edit.
            If (lRC = hosted.IWADHostedForm.EnumMaintainItemRc.Cancel) Then
                Return hosted.IWADHostedForm.EnumMaintainItemRc.Cancel
            End If
        Catch ex As Exception
            Log.Trace.Exception(ex, "External exception in Report Designer (preparation)")
            Return hosted.IWADHostedForm.EnumMaintainItemRc.Cancel
        End Try
        ' This is reached for any non-Cancel result from the delegate, and the method then reports
        ' OK.
        CreateNewDataprovidersAndTouchNode(iItemTagNode)
        Return hosted.IWADHostedForm.EnumMaintainItemRc.OK
    End Function

    ' Auto-inject required data providers for new bindings
    Private Sub CreateNewDataprovidersAndTouchNode(ByVal iItemTagNode As XmlElement)
        Dim lDPrefNew As XmlElement
        Log.Trace.Assert(iItemTagNode IsNot Nothing, "No information provided")
        Dim lWebTemplate As WebTemplate = WebTemplateFactory.FindTemplateByOwnerDocument(iItemTagNode)
        If lWebTemplate Is Nothing Then
            Return
        End If
        ' The matches are collected first so the second loop can change DATA_PROVIDER_REF without
        ' iterating the selection it alters.
        Dim lDataProviderList As New ArrayList
        ' This selects each REPORT_DATA_BINDING whose DATA_PROVIDER_REF child has the value
        ' '!NEW'.
        For Each lDPrefNew In iItemTagNode.SelectNodes("bi:param[@name='REPORT_DATA_BINDING_LIST']/" _
                                                       & "bi:param[@name='REPORT_DATA_BINDING' and " _
                                                       & "bi:param[@name='DATA_PROVIDER_REF' and @value = '!NEW']]", _
                                                       BINamespaceManager.xmlnsmgr)
            lDataProviderList.Add(lDPrefNew)
        Next

        For Each lDPrefNew In lDataProviderList
            Dim lDPrefNewname As String 'will be unique DP
            Dim lSourceName As String
            Dim lSourceType As String
            ' For example, if REPORT_DATA_SOURCE is 'T' and its child parameter 'T' holds 'V', the
            ' type is 'T' and the name is 'V'. A missing parameter yields '%NV%'.
            lSourceType = WADServices.WADsBIXDoc.Simple.getParameterValueOrDefault(lDPrefNew, "REPORT_DATA_SOURCE", "%NV%")
            lSourceName = WADServices.WADsBIXDoc.Simple.getParameterValueOrDefault(lDPrefNew, "REPORT_DATA_SOURCE/" & lSourceType, "%NV%")
            ' The name is generated from the owner document, which gives each '!NEW' binding its
            ' own data provider.
            lDPrefNewname = WADServices.WADsBIXDoc.GenerateInitialName(iItemTagNode.OwnerDocument, WADServices.WADsBIXDoc.EnumNameType.DataProvider, Nothing)
            BExTrace.WriteLine(TraceLevel.Verbose, " Injection of Dataprovider " & lDPrefNewname & "TECHNAME= " & lSourceName & "  " & iItemTagNode.OuterXml)
            Dim lInjectedQueryViewDP As New BExXMLDoc
            ' The provider's INITIAL_STATE holds the source type, and a nested parameter named by
            ' that type carries the source name.
            lInjectedQueryViewDP.LoadXml("<bi:data_provider name='" & lDPrefNewname & _
                                          "' type='QUERY_VIEW_DATA_PROVIDER' xmlns:bi='http://xml.sap.com/2005/01/bi/wad/bisp' >" _
                                          & "<bi:param name='INITIAL_STATE' value='" & Security.SecurityElement.Escape(lSourceType) & "' >" _
                                          & "<bi:param name='" & Security.SecurityElement.Escape(lSourceType) & "' value='" & Security.SecurityElement.Escape(lSourceName) & "' />" _
                                          & "</bi:param></bi:data_provider>")
            Dim lInjectedQueryViewDPElement As XmlElement = lWebTemplate.InjectMDItem(lInjectedQueryViewDP.DocumentElement)
            ' The element returned by the injection, not the temporary document, is the one
            ' announced to the template controller.
            DirectCast(lWebTemplate, IWebTemplateControllerCalls).AnnounceNewDataprovider(lInjectedQueryViewDPElement)
            Log.Trace.Assert(lInjectedQueryViewDPElement IsNot Nothing, "Injection of Dataprovider Failed !? " & lInjectedQueryViewDP.ToIndentString & " ItemTAG = " & iItemTagNode.OuterXml)
            ' Replacing '!NEW' with the generated name means this binding no longer matches the
            ' selection on later calls.
            WADServices.WADsBIXDoc.Simple.setParameter(lDPrefNew, "DATA_PROVIDER_REF", lDPrefNewname)
        Next
        lWebTemplate.TouchItemTagNode(iItemTagNode.GetAttribute("name"))
        ' REPORT_DATA_SOURCE is removed from every binding, not only the new ones. ToList fixes
        ' the set before the nodes are detached.
        For Each lSource As XmlElement In iItemTagNode.SelectNodes("bi:param[@name='REPORT_DATA_BINDING_LIST']/bi:param[@name='REPORT_DATA_BINDING']/bi:param[@name='REPORT_DATA_SOURCE']", BINamespaceManager.xmlnsmgr).Cast(Of XmlElement).ToList
            lSource.ParentNode.RemoveChild(lSource)
        Next
        BExTrace.WriteLine(TraceLevel.Verbose, " End of dataprovider Creation ItemTag = ", iItemTagNode.OuterXml)
    End Sub

End Class
