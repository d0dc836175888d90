' Stand-in for the host program's libraries ScriptProxy and SAFCompNET: the document's proxy and the grid's selection,
' filled by the host, and the form that lists import and export messages.
Imports Mellaria.SAF.SAFTypeLibNET

Namespace ScriptProxy
    Public Class SAFUIObject
        Public ReadOnly Properties As New Dictionary(Of String, Object)
    End Class

    Public Class SAFSBEproxy
        Public ReadOnly Values As New Dictionary(Of String, Object)
        Public ReadOnly DataObject As New Dictionary(Of String, ISAFObject)
        Public ReadOnly UIObject As New Dictionary(Of String, SAFUIObject)
    End Class
End Namespace

Namespace SAFCompNET
    Public Class SelectedBookmarks
        Inherits List(Of Object)
    End Class

    Public Class frmImpMessagesBase
        Inherits Form
        Private ReadOnly mText As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill}

        Public Sub New()
            Controls.Add(mText)
        End Sub

        Public Property Messages As String
            Get
                Return mText.Text
            End Get
            Set(ByVal Value As String)
                mText.Text = Value
            End Set
        End Property
    End Class
End Namespace
