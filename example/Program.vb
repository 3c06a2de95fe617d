' Plays the host program: opens a template file and maintains one of its items.
Module Program

    Sub Main(ByVal iArgs As String())
        Dim lDoc As New BExXMLDoc
        lDoc.Load(iArgs(0))
        Dim lTemplate As New com.sap.bi.et.wad.pageobjects.WebTemplate(lDoc)
        Dim lItem As XmlElement = lDoc.SelectSingleNode("//*[@name='" & iArgs(1) & "']")
        Console.WriteLine(WADHostFactory.obtainInterface().MaintainItem(lItem, Nothing, Nothing).ToString)
        Console.WriteLine(lDoc.ToIndentString)
    End Sub

End Module
