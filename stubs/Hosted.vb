' Stand-in for the host program's plug-in contract and for the external report item designer.
Namespace wad.hosted

    Public Interface IWADHostServicesProvider
    End Interface

    Public Interface IWADHostedForm
        Enum EnumMaintainItemRc
            OK
            Cancel
        End Enum

        Function MaintainItem(ByVal iItemTagNode As XmlElement, ByVal iLibItemTagNode As XmlElement, ByVal iServicesProvider As IWADHostServicesProvider, Optional ByVal iIsLibItem As Boolean = False) As EnumMaintainItemRc
    End Interface

End Namespace

Namespace wad.RDHost

    ' The designer that obtainInterface hands out; Nothing stands for a designer that is not installed.
    Public Class WADRDHostFactory
        Public Shared Designer As hosted.IWADHostedForm = New OKDesigner

        Public Shared Function obtainInterface() As hosted.IWADHostedForm
            If Designer Is Nothing Then Throw New InvalidOperationException("Report Item Designer not installed")
            Return Designer
        End Function

        ' Closes the designer with OK and leaves the item as it is.
        Private Class OKDesigner
            Implements hosted.IWADHostedForm

            Public Function MaintainItem(ByVal iItemTagNode As XmlElement, ByVal iLibItemTagNode As XmlElement, ByVal iServicesProvider As hosted.IWADHostServicesProvider, Optional ByVal iIsLibItem As Boolean = False) As hosted.IWADHostedForm.EnumMaintainItemRc Implements hosted.IWADHostedForm.MaintainItem
                Return hosted.IWADHostedForm.EnumMaintainItemRc.OK
            End Function
        End Class
    End Class

End Namespace
