' Stand-in for the host program's SQL Server connection and record sets (SAFTypeLibNET), over a SQLite database file,
' and for its callback, on the console.

Namespace SAFTypeLibNET
    Public Class SAFConnect
        Implements ISAFConnect
        Private ReadOnly mConnection As SqliteConnection

        Public Sub New(ByVal DatabaseFile As String)
            mConnection = New SqliteConnection("Data Source=" & DatabaseFile)
            mConnection.Open()
        End Sub

        Public ReadOnly Property Parent As ISAFConnect Implements ISAFConnect.Parent
            Get
                Return Me
            End Get
        End Property

        ' Runs T-SQL after rewriting what SQLite lacks of it; values are bound as @p0, @p1, ...
        Public Function OpenRecordSet(ByVal SQL As String, ParamArray Values() As Object) As SAFRecordSet
            ' SQL Server accepts the table hint with (nolock), the N'' Unicode prefix and convert
            ' style 104 (dd.mm.yyyy) natively, but SQLite does not. This stub strips the first two
            ' and maps the third to strftime, and only when its argument has no comma or
            ' parenthesis. Any other T-SQL passes through unchanged and can fail here.
            SQL = Regex.Replace(SQL, "\s*with\s*\(nolock\)", "", RegexOptions.IgnoreCase)
            SQL = Regex.Replace(SQL, "\bN'", "'")
            SQL = Regex.Replace(SQL, "convert\(nchar\(10\),\s*([^,()]+),\s*104\)", "strftime('%d.%m.%Y',$1)", RegexOptions.IgnoreCase)
            Using Command As SqliteCommand = mConnection.CreateCommand()
                Command.CommandText = SQL
                For i As Integer = 0 To UBound(Values)
                    Command.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Return New SAFRecordSet(Me, Reader)
                End Using
            End Using
        End Function

        Public Function InitObject(ByVal SQL As String, ByVal Name As String, ByVal Caption As String, ByVal KeyField As String, ByVal RSType As SAFRecordSetType) As ISAFObject Implements ISAFConnect.InitObject
            Return OpenRecordSet(SQL)
        End Function

        Public Function GetUserOption(ByVal IDUser As Integer, ByVal Category As String, ByVal Name As String, ByVal DefaultValue As Object, ByVal Common As Boolean) As Object Implements ISAFConnect.GetUserOption
            Dim RS As SAFRecordSet = OpenRecordSet("select OptValue from SAFUserOption where IDUser=@p0 and Category=@p1 and Name=@p2", IDUser, Category, Name)
            Return If(RS.EOF, DefaultValue, RS.Field("OptValue"))
        End Function
    End Class

    Public Class SAFRecordSet
        Implements ISAFObject
        Private ReadOnly mTable As New DataTable
        Private mRow As Integer

        Public Sub New(ByVal Connect As ISAFConnect, ByVal Reader As IDataReader)
            SAFConnect = Connect
            For i As Integer = 0 To Reader.FieldCount - 1
                mTable.Columns.Add(Reader.GetName(i), GetType(Object))
            Next
            While Reader.Read()
                Dim Values(Reader.FieldCount - 1) As Object
                Reader.GetValues(Values)
                mTable.Rows.Add(Values)
            End While
        End Sub

        Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Public Property Filter As String = "" Implements ISAFObject.Filter
        Public Property Parent As ISAFObject Implements ISAFObject.Parent

        Public Function Field(ByVal Name As String) As Object Implements ISAFObject.Field
            Return mTable.Rows(mRow)(Name)
        End Function

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mRow >= mTable.Rows.Count
            End Get
        End Property

        ' Searches from the first row and moves to the first that meets the criteria.
        Public Function Find(ByVal Criteria As String, ByVal Direction As SAFFindDirectionEnum) As Boolean Implements ISAFObject.Find
            Dim Found() As DataRow = mTable.Select(Criteria)
            If Found.Length = 0 Then Return False
            mRow = Found.Min(Function(Row) mTable.Rows.IndexOf(Row))
            Return True
        End Function

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            mRow = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            mRow += 1
        End Sub

        Public Property Bookmark As Object Implements ISAFObject.Bookmark
            Get
                Return mRow
            End Get
            Set(ByVal Value As Object)
                mRow = CInt(Value)
            End Set
        End Property
    End Class

    Public Class SAFConsoleCallback
        Implements ISAFCallback
        Private mStep, mMax As Integer

        Public Sub Notify(ByVal ID As Integer, ByVal Notify As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) Implements ISAFCallback.Notify
            Select Case Notify
                Case enuSAFNotifies.SAFNotifySetMax : mMax = CInt(Value)
                Case enuSAFNotifies.SAFNotifyStepProgress : mStep += CInt(Value)
            End Select
            Console.WriteLine("Progress {0} of {1} {2}", mStep, mMax, Text)
        End Sub

        Public Function MsgBox(ByVal ID As Integer, ByVal Text As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Console.WriteLine(Text)
            If (Style And SAFMsgBoxStyle.SAFYesNo) = 0 Then Return Nothing
            Console.Write("(y/n) ")
            Return If(LCase(Console.ReadLine()) = "y", SAFMsgBoxResult.SAFYes, SAFMsgBoxResult.SAFNo)
        End Function
    End Class
End Namespace
