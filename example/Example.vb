Imports Mellaria.SAF.SAFKMDINFExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFCompNET
Imports Mellaria.SAF.ServFunctions

' Does the host program's part: opens the database, creates KMDInfExp as the VPIKMDInf list or the VAT return
' document does, runs its export to FILE and prints what it asks the host to refresh.
Public Module Example
    ''' <summary>
    ''' Args(0) is the database file and Args(1) the export file, and any further arguments are
    ''' option pairs. It returns 1 for too few arguments, 2 when ExportData reports failure, and 0
    ''' otherwise.
    ''' </summary>
    Public Function Main(ByVal Args() As String) As Integer
        If Args.Length < 2 Then
            Console.WriteLine("Example.exe DATABASE FILE [--ids ID,ID...] [--where CONDITION] [--document ID]")
            Return 1
        End If
        Dim Options As New Dictionary(Of String, String)
        ' Pairs are read from index 2 on, so a trailing option with no value is skipped. For
        ' example, with five arguments only i=2 runs and Args(4) is dropped. A repeated option
        ' keeps its last value.
        For i As Integer = 2 To Args.Length - 2 Step 2
            Options(Args(i)) = Args(i + 1)
        Next
        Dim Connect As New SAFConnect(Args(0))
        Dim Plugin As ISAFImportExportNET = New KMDInfExp
        Dim Proxy As New SAFSBEproxy
        Dim IDs() As Integer = {}
        Dim Selection As Object = Nothing
        If Options.ContainsKey("--ids") Then
            ' Any ID that is not a number makes CInt throw before anything opens.
            IDs = Array.ConvertAll(Split(Options("--ids"), ","), Function(ID) CInt(ID))
            ' One ID is passed as a plain Integer and several as an array; the tests show the
            ' plugin then asks for RefreshCurrent or RefreshAll. Without --ids, Selection stays
            ' Nothing.
            Selection = If(IDs.Length = 1, CObj(IDs(0)), IDs)
        End If
        Dim Where As String = ""
        ' When --where is absent, TryGetValue resets Where to Nothing, so the empty string set
        ' above does not survive.
        Options.TryGetValue("--where", Where)
        Dim SAFObject As SAFRecordSet
        If Options.ContainsKey("--document") Then
            Dim DocumentID As Integer = CInt(Options("--document"))
            Dim Rows As SAFRecordSet = Connect.OpenRecordSet("select * from VPIKMDInf where IDVPInvoicesMadeOut=@p0", DocumentID)
            Dim Grid As New SAFUIObject
            Dim Marks As New SelectedBookmarks
            ' Bookmarks are collected only for the IDs found among this document's rows. IDs from
            ' other documents are silently skipped.
            For Each ID As Integer In IDs
                If Rows.Find("ID=" & ID, SAFFindDirectionEnum.SAFFindForward) Then Marks.Add(Rows.Bookmark)
            Next
            ' Find has moved the position, so the rows are rewound before the plugin reads them.
            Rows.FirstRec()
            Rows.Filter = Where
            Grid.Properties("SelBookmarks") = Marks
            ' In document mode the exported object is the document record, and its rows, the
            ' KDRows and the grid selection reach the plugin only through the proxy keys below.
            SAFObject = Connect.OpenRecordSet("select * from VPInvoicesMadeOut where ID=@p0", DocumentID)
            Proxy.Values("KMDAndINF") = True
            Proxy.DataObject("DocData") = SAFObject
            Proxy.DataObject("VPIKMDINF") = Rows
            Proxy.DataObject("@KDRows") = Connect.OpenRecordSet("select * from KDRows where IDVPInvoicesMadeOut=@p0", DocumentID)
            Proxy.UIObject("VPIKMDINF") = Grid
        Else
            SAFObject = Connect.OpenRecordSet("select * from VPIKMDInf")
            SAFObject.Filter = Where
            Proxy.Values("KMDAndINF") = False
        End If
        Plugin.Callback = New SAFConsoleCallback
        ' The proxy must be in the plugin's properties before ExportData, which reads it from
        ' there in both modes.
        ParamsValue(Plugin.Properties, "SBEProxy") = Proxy
        Dim Done As Boolean = Plugin.ExportData(SAFObject, Selection, Args(1))
        ' Refresh is set by the plugin during the export; the tests show it empty after a refused
        ' or failed export.
        Console.WriteLine("Refresh: " & ParamsValue(Plugin.Properties, "Refresh"))
        Return If(Done, 0, 2)
    End Function
End Module
