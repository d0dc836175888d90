Option Compare Text
Option Explicit On

Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.ScriptProxy
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFCompNET
Imports System.IO
Imports System.Text

''' <summary>
''' Exports VPIKMDInf rows to a semicolon-separated text file through the host's ISAFImportExportNET
''' plug-in contract, and does nothing on import. The host supplies a callback for progress and
''' message boxes, and a parameter set. ExportData reads the SBEProxy entry from that set and writes
''' the Refresh mode back into it. It builds an SQL filter from the selection, grid bookmarks or
''' object filters, and refuses to export rows that lack a tax rate or a registration number. It
''' then writes an optional KMD3 summary header, one line per row and an optional group footer, and
''' sends errors to a shared handler that appends them to a ".err" file.
''' </summary>
Public Class KMDInfExp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through the write-only Callback property and used for progress notifications
    ''' and message boxes; several calls in ExportData check it for Nothing, but the success message
    ''' and overwrite prompt call it directly.
    ''' </summary>
    Private mCallback As ISAFCallback
    Private mProperties As ISAFParams
    ''' <summary>
    ''' Taken from the exported object on each ExportData call and used to run every query.
    ''' </summary>
    Private mSAFConnect As ISAFConnect

    Private WriteOnly Property ISAFImportExportNET_Callback() As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(ByVal value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties() As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(ByVal value As ISAFParams)
            mProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Runs from New, so the parameter set and its FileMask exist before the host reads Properties.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        mProperties = VB6Helper.CreateParams()
        SAFServFunctions.ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.str_FileFilterText, "", "")
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing
    End Sub

    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim SelectionKMDRows As Boolean
        Dim WriteKMDHeader As Boolean
        Dim KMDCodes() As String
        Dim i As Integer
        Dim FileFooter, ErrMsg, fNErrMsg As String
        Dim sFilter As String
        Dim KMDFileHeader As String
        Dim oRS As ISAFObject = Nothing
        Dim sw As StreamWriter = Nothing
        Dim ErrMessages As String = ""
        Dim SBEproxy As SAFSBEproxy = Nothing
        Dim VPIKMDInfoIDs As String = ""
        Dim VPIKMDInfoFilter As String = ""
        Dim WriterOpen As Boolean
        Dim VPIKMDInfoBookmark As Object
        Dim KMDExt As Boolean
        Dim f As frmImpMessagesBase
        Dim VPIID As Integer

        ' Defaults to True, so an early exit, a cancelled overwrite, a missing filter or a
        ' validation failure with no runtime error still returns True; only a runtime error turns
        ' it False.
        ISAFImportExportNET_ExportData = True
        On Error GoTo Err_Handler
        If SAFObject Is Nothing Then Return ISAFImportExportNET_ExportData
        mSAFConnect = SAFObject.SAFConnect

        If mCallback IsNot Nothing Then
            mCallback.Notify(123, enuSAFNotifies.SAFNotifyStepProgress, "", 1)
            ' Sets the progress range to 7; the later StepProgress calls advance it as each phase
            ' completes.
            mCallback.Notify(123, enuSAFNotifies.SAFNotifySetMax, "", 7)
        End If

        ' Adds ".csv" only when the path contains a backslash and its last segment has no dot,
        ' e.g. "C:\out\kmd" becomes "C:\out\kmd.csv", while a bare "kmd" stays unchanged.
        If Trim(FileName) <> "" AndAlso InStr(FileName, "\") > 0 Then
            Dim filestr() As String = Split(FileName, "\")
            If InStr(1, filestr(UBound(filestr)), ".") = 0 Then FileName &= ".csv"
        End If

        ' Expects the host to have placed an SBEProxy entry in Properties; its KMDAndINF value
        ' chooses between the document-bound export and the plain filter-based export.
        SBEproxy = ParamsValue(mProperties, "SBEProxy")
        KMDExt = SBEproxy.Values("KMDAndINF")

        If KMDExt Then
            SAFObject = SBEproxy.DataObject("VPIKMDINF")
            ' The current document's id later limits every query to rows whose idvpinvoicesmadeout
            ' matches it.
            VPIID = SBEproxy.DataObject("DocData").Field("id")

            ' Every report gets a header, but only non-"K" report types also get detail rows; for
            ' "K" no detail query is run, so oRS stays Nothing and both validation checks are
            ' skipped.
            If Convert.ToString(SBEproxy.DataObject("DocData").Field("ReportType")) <> "K" Then
                WriteKMDHeader = True
                SelectionKMDRows = True
            Else
                WriteKMDHeader = True
                SelectionKMDRows = False
            End If

            ' When the grid's data object already has a filter, the selection becomes Nothing, so
            ' the later branch wraps that filter in a subquery; otherwise "1=1" selects all rows
            ' of the document.
            If SBEproxy.DataObject("VPIKMDINF").Filter <> "" Then
                VPIKMDInfoFilter = Nothing
            Else
                VPIKMDInfoFilter = "1=1"
            End If

            If SBEproxy.UIObject("VPIKMDINF") IsNot Nothing Then
                ' Selected grid rows override either choice: the current bookmark is saved, each
                ' selected bookmark is visited to collect its id, and the bookmark is restored so
                ' the grid position is unchanged. For ids 5 and 9 the string ",5,9" becomes "T.ID
                ' in(5,9)".
                If CType(SBEproxy.UIObject("VPIKMDINF").Properties("SelBookmarks"), SelectedBookmarks).Count > 0 Then
                    VPIKMDInfoBookmark = SBEproxy.DataObject("VPIKMDINF").Bookmark
                    For i = 0 To CType(SBEproxy.UIObject("VPIKMDINF").Properties("SelBookmarks"), SelectedBookmarks).Count - 1
                        SBEproxy.DataObject("VPIKMDINF").Bookmark = CType(SBEproxy.UIObject("VPIKMDINF").Properties("SelBookmarks"), SelectedBookmarks)(i)
                        VPIKMDInfoIDs &= "," & Convert.ToString(SBEproxy.DataObject("VPIKMDINF").Field("id"))
                    Next i
                    SBEproxy.DataObject("VPIKMDINF").Bookmark = VPIKMDInfoBookmark
                    VPIKMDInfoIDs = Mid(VPIKMDInfoIDs, 2)
                    VPIKMDInfoFilter = "T.ID in(" & VPIKMDInfoIDs & ")"
                End If
            End If

            Selection = VPIKMDInfoFilter
        Else
            SelectionKMDRows = True
        End If

        ' Tells the host which refresh to do afterwards; a single selected id narrows it to
        ' RefreshCurrent, and the error handler clears it.
        ParamsValue(mProperties, "Refresh") = "RefreshAll"

        If Not IsNothing(Selection) Then
            If IsArray(Selection) Then
                For i = LBound(Selection) To UBound(Selection)
                    VPIKMDInfoFilter &= "," & Selection(i)
                Next i
                ' After the loop i is one past UBound, so with a zero-based array this is true
                ' only for a single element, e.g. Selection(0)=42 gives "T.ID IN (42)" and
                ' RefreshCurrent.
                If i = 1 Then
                    ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
                End If
                sFilter = "T.ID IN (" & Mid(VPIKMDInfoFilter, 2) & ")"
            ElseIf IsNumeric(Selection) Then
                sFilter = "T.ID=" & Selection
                ParamsValue(mProperties, "Refresh") = "RefreshCurrent"
            Else
                sFilter = Selection
            End If
        ElseIf Trim(SAFObject.Filter) <> "" Then
            sFilter = "T.ID in(select ID from VPIKMDInf where " & Trim(SAFObject.Filter) & ")"
        ElseIf Trim(SAFObject.Parent.Filter) <> "" Then
            sFilter = "T.ID in(select ID from VPIKMDInf where " & Trim(SAFObject.Parent.Filter) & ")"
        Else
            ' With no selection and no filter on the object or its parent, nothing is written and
            ' the function returns True.
            GoTo Err_Exit
        End If

        If mCallback IsNot Nothing Then
            mCallback.Notify(123, enuSAFNotifies.SAFNotifyStepProgress, "", 1)
        End If

        FileFooter = ""
        If CBool(mSAFConnect.GetUserOption(0, "Export", "KMDInfGroup", 0, False)) Then
            ' The group footer uses the registration number of the company named by the
            ' Owner/GRCompany option; with no matching company the footer stays empty.
            oRS = mSAFConnect.Parent.InitObject("select RegNo from GRCompany with (nolock) where ID=(select cast(OptValue as int) from SAFOption where Category=N'Owner' and Name=N'GRCompany')", "", "", "", SAFRecordSetType.SAFForwardRS)
            If Not oRS.EOF Then
                FileFooter = "G;" & oRS.Field("RegNo") & ";FALSE;FALSE"
            End If
            oRS = Nothing
        End If

        If KMDExt Then
            If SelectionKMDRows Then
                ' Rows of type A with an empty TaxRate block the export; the message is raised
                ' through the error handler, which writes the ".err" file.
                oRS = mSAFConnect.Parent.InitObject("select count(*) as C" & vbNewLine & _
                "from VPIKMDInf T" & vbNewLine & _
                "where " & sFilter & " and idvpinvoicesmadeout=" & VPIID & " and T.Type=N'A' and T.TaxRate=N''", "", "", "", SAFRecordSetType.SAFForwardRS)
            End If
        Else
            oRS = mSAFConnect.Parent.InitObject("select count(*) as C" & vbNewLine & _
            "from VPIKMDInf T" & vbNewLine & _
            "where " & sFilter & " and T.Type=N'A' and T.TaxRate=N''", "", "", "", SAFRecordSetType.SAFForwardRS)

        End If
        If Not oRS Is Nothing AndAlso CInt(oRS.Field("C")) > 0 Then
            ErrMsg = UIStrings.SStr(UIStrings.safStrings.str_msgTaxRate_Comment)
            oRS = Nothing
            GoTo Err_Handler
        End If
        oRS = Nothing

        If KMDExt Then
            If SelectionKMDRows Then
                ' Any selected row with an empty RegNo blocks the export in the same way.
                oRS = mSAFConnect.Parent.InitObject("select count(*) as C" & vbNewLine & _
                                                    "from VPIKMDInf T" & vbNewLine & _
                                                    "where " & sFilter & " and idvpinvoicesmadeout=" & VPIID & " and T.RegNo=N''", "", "", "", SAFRecordSetType.SAFForwardRS)
            End If
        Else
            oRS = mSAFConnect.Parent.InitObject("select count(*) as C" & vbNewLine & _
                                                "from VPIKMDInf T" & vbNewLine & _
                                                "where " & sFilter & " and T.RegNo=N''", "", "", "", SAFRecordSetType.SAFForwardRS)

        End If
        If Not oRS Is Nothing AndAlso CInt(oRS.Field("C")) > 0 Then
            ErrMsg = UIStrings.SStr(UIStrings.safStrings.str_msgCompanyRegNo)
            oRS = Nothing
            GoTo Err_Handler
        End If
        oRS = Nothing

        If mCallback IsNot Nothing Then
            mCallback.Notify(123, enuSAFNotifies.SAFNotifyStepProgress, "", 1)
        End If

        ' Errors while checking for or asking about an existing file are ignored here; answering
        ' No leaves through Err_Exit before the file is touched.
        On Error Resume Next
        If File.Exists(FileName) Then
            If mCallback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.str_OverwriteFile), SAFMsgBoxStyle.SAFYesNo Or SAFMsgBoxStyle.SAFQuestion, "", "", 0) = SAFMsgBoxResult.SAFNo Then
                GoTo Err_Exit
            End If
        End If
        On Error GoTo Err_Handler
        ' Opened with append False, so an existing file is replaced; WriterOpen lets the handler
        ' close it if a later step fails.
        sw = New StreamWriter(FileName, False, System.Text.Encoding.UTF8)

        WriterOpen = True

        If mCallback IsNot Nothing Then
            mCallback.Notify(123, enuSAFNotifies.SAFNotifyStepProgress, "", 1)
        End If

        If KMDExt Then
            If SelectionKMDRows Then
                oRS = mSAFConnect.Parent.InitObject("select T.Type, T.Regno, C.Name, T.SourceDocNo, convert(nchar(10),T.DocDate,104) as DocDate" & vbNewLine & _
                "   , T.TotalAmount, T.TaxRate, T.AmountA, T.AmountB, T.TaxComment" & vbNewLine & _
                "from VPIKMDInf T" & vbNewLine & _
                "   inner join GRCompany C with (nolock) on C.ID=T.IDGRCompany" & vbNewLine & _
                "where " & sFilter & " and idvpinvoicesmadeout=" & VPIID, "", "", "", SAFRecordSetType.SAFForwardRS)
            End If
        Else
            oRS = mSAFConnect.Parent.InitObject("select T.Type, T.Regno, C.Name, T.SourceDocNo, convert(nchar(10),T.DocDate,104) as DocDate" & vbNewLine & _
                                                "   , T.TotalAmount, T.TaxRate, T.AmountA, T.AmountB, T.TaxComment" & vbNewLine & _
                                                "from VPIKMDInf T" & vbNewLine & _
                                                "   inner join GRCompany C with (nolock) on C.ID=T.IDGRCompany" & vbNewLine & _
                                                "where " & sFilter, "", "", "", SAFRecordSetType.SAFForwardRS)

        End If

        ' Fixes the order of the 23 summary columns that follow the four flag fields in the KMD3
        ' header.
        KMDCodes = Split("1;2;x;3;3.1;3.1.1;3.2;3.2.1;5;5.1;5.2;5.3;5.3A;5.4;5.4A;6;6.1;7;7.1;8;9;10;11", ";")
        If KMDExt Then
            If WriteKMDHeader Then
                Dim KDRows As ISAFObject = SBEproxy.DataObject("@KDRows")
                KMDFileHeader = "KMD3;"
                If Not SelectionKMDRows Then
                    KMDFileHeader &= "FALSE;FALSE;"
                Else
                    ' The flags are FALSE when a row of that type exists and TRUE when none does;
                    ' Find moves the cursor, which is why the detail loop starts with FirstRec.
                    If oRS.Find("type='A'", SAFFindDirectionEnum.SAFFindForward) Then
                        KMDFileHeader &= "FALSE;"
                    Else
                        KMDFileHeader &= "TRUE;"
                    End If
                    If oRS.Find("type='B'", SAFFindDirectionEnum.SAFFindForward) Then
                        KMDFileHeader &= "FALSE;"
                    Else
                        KMDFileHeader &= "TRUE;"
                    End If
                End If
                KMDFileHeader &= "FALSE;FALSE"
                For i = 0 To UBound(KMDCodes)
                    ' Each code is looked up in @KDRows by u_xmlfieldname "KMD <code>". A found
                    ' code gives its AmountBase as "0.00", or an empty field when it is zero,
                    ' except that 5.3A and 5.4A give their u_repdata text. A missing code gives an
                    ' empty column, so the column count stays the same.
                    If KDRows.Find("u_xmlfieldname='KMD " & KMDCodes(i) & "'", SAFFindDirectionEnum.SAFFindForward) Then
                        If KMDCodes(i) <> "5.4A" AndAlso KMDCodes(i) <> "5.3A" Then
                            KMDFileHeader &= ";" & If(CDbl(KDRows.Field("AmountBase")) <> 0, Vb6Format(KDRows.Field("AmountBase"), "0.00"), "")
                        Else
                            KMDFileHeader &= ";" & Convert.ToString(KDRows.Field("u_repdata"))
                        End If
                    Else
                        KMDFileHeader &= ";"
                    End If
                Next
                sw.WriteLine(KMDFileHeader)
                KDRows = Nothing
            End If
        End If

        If SelectionKMDRows AndAlso Not oRS Is Nothing Then
            With oRS
                .FirstRec()
                Do Until .EOF
                    ' Each line has ten fields: Type;Regno;empty
                    ' name;SourceDocNo;DocDate;TotalAmount, then three type-dependent fields, then
                    ' TaxComment. The name is selected but deliberately left blank.
                    sw.Write(Trim(.Field("Type")) & ";")
                    sw.Write(Trim(.Field("Regno")) & ";")
                    sw.Write(";") 'Name
                    sw.Write(Trim(.Field("SourceDocNo")) & ";")
                    sw.Write(Trim(Vb6Format(.Field("DocDate"), "dd.mm.yyyy")) & ";")
                    sw.Write(Vb6Format(.Field("TotalAmount"), "0.00") & ";")
                    ' Both branches write exactly three fields, keeping columns aligned. Type A
                    ' writes TaxRate, an empty field and AmountA, with AmountA left empty when
                    ' TaxComment is "02". Other types write an empty field, AmountB and an empty
                    ' field.
                    If Trim(.Field("Type")) = "A" Then
                        sw.Write(Trim(.Field("TaxRate")) & ";")
                        sw.Write(";")
                        If Trim(.Field("TaxComment")) = "02" Then
                            sw.Write(";")
                        Else
                            sw.Write(Vb6Format(.Field("AmountA"), "0.00") & ";")
                        End If
                    Else
                        sw.Write(";")
                        sw.Write(Vb6Format(.Field("AmountB"), "0.00") & ";")
                    End If
                    sw.WriteLine(Trim(.Field("TaxComment")))
                    .NextRec()
                Loop
            End With
        End If
        If FileFooter <> "" Then sw.WriteLine(FileFooter)
        sw.Close()

        If Trim(ErrMessages) = "" Then
            mCallback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), SAFMsgBoxStyle.SAFInformation, "", "", 0)
        End If

' The normal path also falls through here, so this block and the handler below run on every exit
' that gets this far.
Err_Exit:
        WriterOpen = False
        If Trim(ErrMessages) <> "" Then
            sw = New StreamWriter(FileName & ".err", True, System.Text.Encoding.UTF8)
            sw.WriteLine(vbNewLine & "****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & ErrMessages)
            sw.Close()
            If mCallback IsNot Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAFNotifySetText, " ", Nothing)
                mCallback.Notify(124, enuSAFNotifies.SAFNotifyClose, "", Nothing)
                f = New frmImpMessagesBase
                f.Messages = ErrMessages
                f.ShowDialog()
                f.Dispose()
                f = Nothing
            End If
        End If
        ' Cleared before falling into Err_Handler, so a normal run reaches the handler with no
        ' message and writes nothing there.
        ErrMsg = ""

Err_Handler:
        fNErrMsg = Err.Description
        ' Resets the active error state so the handler's own On Error Resume Next applies and a
        ' failure while logging cannot re-enter the handler.
        On Error GoTo -1
        On Error Resume Next
        If WriterOpen Then
            If sw IsNot Nothing Then sw.Close()
            WriterOpen = False
        End If
        ' ErrMsg carries validation messages and fNErrMsg carries runtime errors; either one is
        ' appended with a timestamp to FileName plus ".err" and shown, but only a runtime error
        ' makes the result False.
        If ErrMsg <> "" OrElse fNErrMsg <> "" Then
            If fNErrMsg <> "" Then ISAFImportExportNET_ExportData = False
            ParamsValue(mProperties, "Refresh") = ""
            sw = New StreamWriter(FileName & ".err", True, System.Text.Encoding.UTF8)
            sw.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & ErrMsg & vbNewLine & fNErrMsg)
            sw.Close()
            If mCallback IsNot Nothing Then
                mCallback.Notify(124, enuSAFNotifies.SAFNotifySetText, " ", Nothing)
                mCallback.MsgBox(124, ErrMsg & vbNewLine & fNErrMsg, SAFMsgBoxStyle.SAFExclamation, "", "", 0)
            End If
        End If
        Err.Clear()
        Return ISAFImportExportNET_ExportData
    End Function

    ''' <summary>
    ''' Accepts any object and selection without showing options.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As ISAFObject, ByVal Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        ISAFImportExportNET_SetOptions = True
    End Function

    ''' <summary>
    ''' Import is not supported, so the result is always Nothing.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Public Property Mode As String Implements ISAFImportExportNET.Mode

End Class
