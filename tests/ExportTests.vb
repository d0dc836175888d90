Imports System.IO
Imports Mellaria.SAF.SAFKMDINFExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Xunit

' Each test makes a database from schema.sql and runs the export through the example, as the host would.
Public Class ExportTests
    ''' <summary>
    ''' xUnit makes a new instance for every test, so each test gets its own temporary folder and
    ''' SQLite file.
    ''' </summary>
    Private ReadOnly mFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly mDatabase As String = Path.Combine(mFolder, "test.db")
    ''' <summary>
    ''' Not ReadOnly, because FailedWriteIsReported points it into a folder that does not exist.
    ''' </summary>
    Private mFile As String = Path.Combine(mFolder, "out.csv")
    Private ReadOnly mDB As New SAFConnect(mDatabase)
    Private mExitCode As Integer

    ''' <summary>
    ''' These are the expected lines for rows 1 to 4 added below. For example, row 1's date
    ''' 2024-02-01 becomes 01.02.2024 and its amount 1200 becomes 1200.00.
    ''' </summary>
    Private Const RowA As String = "A;12345678;;INV-1;01.02.2024;1200.00;20;;1000.00;"
    Private Const RowA02 As String = "A;12345678;;INV-2;31.01.2024;500.50;20;;;02"
    Private Const RowB As String = "B;87654321;;P-7;15.02.2024;2400.00;;2000.00;"
    Private Const RowB2 As String = "B;87654321;;P-8;01.03.2024;99.00;;99.00;"

    Public Sub New()
        mDB.OpenRecordSet(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql")))
        ' Company 1 is made the owner by the SAFOption row below, so its code 10000001 is what the
        ' G footer line carries.
        mDB.OpenRecordSet("insert into GRCompany values (1, 'Owner', @p0), (2, 'Buyer', @p1), (3, 'Seller', @p2)", "10000001", "12345678", "87654321")
        mDB.OpenRecordSet("insert into SAFOption values ('Owner', 'GRCompany', @p0)", "1")
        AddRow(1, 1, 2, "A", "12345678", "INV-1", "2024-02-01", 1200, "20", 1000, 0, "")
        AddRow(2, 1, 2, "A", "12345678", "INV-2", "2024-01-31", 500.5, "20", 400, 0, "02")
        AddRow(3, 1, 3, "B", "87654321", "P-7", "2024-02-15", 2400, "", 0, 2000, "")
        AddRow(4, 2, 3, "B", "87654321", "P-8", "2024-03-01", 99, "", 0, 99, "")
        ' Document 1 has report type D and document 2 has type K; rows 1 to 3 belong to document 1
        ' and row 4 to document 2.
        mDB.OpenRecordSet("insert into VPInvoicesMadeOut values (1, @p0), (2, @p1)", "D", "K")
        ' Only document 1 gets KDRows. Document 2's header therefore comes out with all its amount
        ' fields empty.
        mDB.OpenRecordSet("insert into KDRows values (1, @p0, @p1, ''), (1, @p2, @p3, ''), (1, @p4, 0, ''), (1, @p5, 0, @p6), (1, @p7, 0, @p8)",
                          "KMD 5.1", 150.25, "KMD 1", 12000, "KMD 2", "KMD 5.3A", "x1", "KMD 5.4A", "y2")
    End Sub

    Private Sub AddRow(ParamArray Values() As Object)
        mDB.OpenRecordSet("insert into VPIKMDInf values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)", Values)
    End Sub

    ' Runs the example on the test database and file; Input answers the callback's questions. Returns what it printed.
    Private Function Export(ByVal Input As String, ParamArray Args() As String) As String
        Dim Output As New StringWriter
        Console.SetIn(New StringReader(Input))
        Console.SetOut(Output)
        mExitCode = Example.Main({mDatabase, mFile}.Concat(Args).ToArray())
        Return Output.ToString()
    End Function

    <Fact>
    Public Sub NewPluginHoldsFileMask()
        Dim Plugin As ISAFImportExportNET = New KMDInfExp
        Assert.Equal("CSV files (*.csv)|*.csv|All files (*.*)|*.*", ParamsValue(Plugin.Properties, "FileMask"))
    End Sub

    <Fact>
    Public Sub ListExportWritesSelectedRows()
        Dim Output As String = Export("", "--ids", "1,2,3")
        Assert.Equal({RowA, RowA02, RowB}, File.ReadAllLines(mFile))
        ' A run with three IDs ends with the success message followed by RefreshAll.
        Assert.Contains("Progress 4 of 7", Output)
        Assert.EndsWith("The export is done." & Environment.NewLine & "Refresh: RefreshAll" & Environment.NewLine, Output)
    End Sub

    <Fact>
    Public Sub ListExportOfOneIDOrCondition()
        ' A single ID leads to RefreshCurrent, while a condition with no IDs leads to RefreshAll
        ' even though it matches two rows.
        Assert.Contains("Refresh: RefreshCurrent", Export("", "--ids", "3"))
        Assert.Equal({RowB}, File.ReadAllLines(mFile))
        File.Delete(mFile)
        Assert.Contains("Refresh: RefreshAll", Export("", "--where", "Type='B'"))
        Assert.Equal({RowB, RowB2}, File.ReadAllLines(mFile))
    End Sub

    <Fact>
    Public Sub GroupOptionAddsOwnerFooter()
        ' The option is stored for IDUser 0. It adds the owner footer in list mode and also in
        ' document mode, even when the document has no rows.
        mDB.OpenRecordSet("insert into SAFUserOption values (0, 'Export', 'KMDInfGroup', @p0)", 1)
        Export("", "--ids", "1,3")
        Assert.Equal({RowA, RowB, "G;10000001;FALSE;FALSE"}, File.ReadAllLines(mFile))
        File.Delete(mFile)
        Export("", "--document", "2")
        Assert.Equal({"KMD3;FALSE;FALSE;FALSE;FALSE" & New String(";"c, 23), "G;10000001;FALSE;FALSE"}, File.ReadAllLines(mFile))
    End Sub

    <Fact>
    Public Sub DocumentExportWritesHeaderAndItsRows()
        Export("", "--document", "1")
        ' The header fields come from document 1's KDRows, for example KMD 1 gives 12000.00 and
        ' KMD 5.3A gives x1. It is followed by all three of the document's rows, in table order.
        Assert.Equal({"KMD3;FALSE;FALSE;FALSE;FALSE;12000.00;;;;;;;;;150.25;;;x1;;y2;;;;;;;;", RowA, RowA02, RowB}, File.ReadAllLines(mFile))
    End Sub

    <Fact>
    Public Sub DocumentExportOfSelectedRowsOrReportTypeK()
        Export("", "--document", "1", "--ids", "3")
        ' A selection turns the header's second field to TRUE, and only the selected row 3
        ' follows.
        Assert.Equal({"KMD3;TRUE;FALSE;FALSE;FALSE;12000.00;;;;;;;;;150.25;;;x1;;y2;;;;;;;;", RowB}, File.ReadAllLines(mFile))
        File.Delete(mFile)
        Export("", "--document", "2")
        ' Document 2 is of type K, and its row 4 is left out, so only the header is written.
        Assert.Equal({"KMD3;FALSE;FALSE;FALSE;FALSE" & New String(";"c, 23)}, File.ReadAllLines(mFile))
    End Sub

    <Theory>
    <InlineData("A", "", "12345678", "A row of part A has no tax rate.")>
    <InlineData("B", "", "", "A row has no registry code.")>
    Public Sub RowWithoutTaxRateOrRegNoIsRefused(ByVal Type As String, ByVal TaxRate As String, ByVal RegNo As String, ByVal Message As String)
        ' Row 5 breaks the rule named by Message. The export then writes no file, puts the message
        ' in FILE.err and on the console, and leaves Refresh empty.
        AddRow(5, 1, 2, Type, RegNo, "X", "2024-01-01", 10, TaxRate, 10, 10, "")
        Dim Output As String = Export("", "--ids", "1,5")
        Assert.False(File.Exists(mFile))
        Assert.Contains(Message, File.ReadAllText(mFile & ".err"))
        Assert.Contains(Message, Output)
        Assert.EndsWith("Refresh: " & Environment.NewLine, Output)
    End Sub

    <Fact>
    Public Sub FailedWriteIsReported()
        ' The folder none is never created, so writing fails. The message names the path and Main
        ' returns 2.
        mFile = Path.Combine(mFolder, "none", "out.csv")
        Dim Output As String = Export("", "--ids", "1")
        Assert.Contains(mFile, Output)
        Assert.EndsWith("Refresh: " & Environment.NewLine, Output)
        Assert.Equal(2, mExitCode)
    End Sub

    <Fact>
    Public Sub ExistingFileIsReplacedOnlyOnYes()
        ' Answering n keeps the old content, while answering y replaces it with the export.
        File.WriteAllText(mFile, "old")
        Assert.Contains("The file exists. Overwrite it?", Export("n", "--ids", "1"))
        Assert.Equal("old", File.ReadAllText(mFile))
        Export("y", "--ids", "1")
        Assert.Equal({RowA}, File.ReadAllLines(mFile))
    End Sub
End Class
