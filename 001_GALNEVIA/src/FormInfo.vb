''' <summary>The settings dialog's warning box: the message box with a list, a text lock and a hideable [Ok] ([Yes]).</summary>
Friend Class FormInfo
    Inherits FormMsgBox

    Private ReadOnly ListBoxInfo As New ListBox With {.Dock = DockStyle.Bottom, .Height = 80}

    Public Sub New()
        Controls.Add(ListBoxInfo)
        Size = New Size(520, 300)
    End Sub

    ''' <summary>The text can't be edited while Lock is set.</summary>
    Public Property Lock As Boolean
        Get
            Return TextBoxInfo.ReadOnly
        End Get
        Set(value As Boolean)
            TextBoxInfo.ReadOnly = value
        End Set
    End Property

    Public Property ListVisible As Boolean
        Get
            Return ListBoxInfo.Visible
        End Get
        Set(value As Boolean)
            ListBoxInfo.Visible = value
        End Set
    End Property

    Public Property OkVisible As Boolean
        Get
            Return ButtonOk.Visible
        End Get
        Set(value As Boolean)
            ButtonOk.Visible = value
        End Set
    End Property

    ''' <summary>The [Ok] button doubles as [Yes].</summary>
    Public ReadOnly Property Yes As Boolean
        Get
            Return Ok
        End Get
    End Property
End Class
