' Stand-in for the game's .NET script host API (not the real one): thin subclasses of
' System.Windows.Forms, so that a script's windows open for real.
Imports SWF = System.Windows.Forms

Namespace GTA

    Public Class MouseEventArgs
        Inherits SWF.MouseEventArgs

        Public Sub New(ByVal Button As SWF.MouseButtons, ByVal X As Integer, ByVal Y As Integer)
            MyBase.New(Button, 1, X, Y, 0)
        End Sub
    End Class

End Namespace

Namespace GTA.Forms

    Public Class Form
        Inherits SWF.Form

        Public Shadows Property StartPosition As FormStartPosition
            Get
                ' WinForms gives a new form WindowsDefaultLocation. This getter reports that, and
                ' every other WinForms start position except CenterScreen, as Manual.
                Return If(MyBase.StartPosition = SWF.FormStartPosition.CenterScreen, FormStartPosition.CenterScreen, FormStartPosition.Manual)
            End Get
            Set(ByVal value As FormStartPosition)
                MyBase.StartPosition = If(value = FormStartPosition.CenterScreen, SWF.FormStartPosition.CenterScreen, SWF.FormStartPosition.Manual)
            End Set
        End Property
    End Class

    Public Class ListboxItem
        Public Property DisplayText As String
        Public Property Value As Object

        Public Sub New(ByVal DisplayText As String, ByVal Value As Object)
            Me.DisplayText = DisplayText : Me.Value = Value
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    ''' <summary>A list whose Click hands over the mouse position; its Scrollbar scrolls it.</summary>
    Public Class Listbox
        Inherits SWF.ListBox

        Public Shadows Event Click(ByVal sender As Object, ByVal e As GTA.MouseEventArgs)

        Public Sub New()
            Dim Bar As New Scrollbar With {.Dock = SWF.DockStyle.Right}
            AddHandler Bar.ValueChanged, Sub() TopIndex = System.Math.Min(Bar.Value, System.Math.Max(0, Items.Count - 1))
            Controls.Add(Bar)
        End Sub

        Public Shadows ReadOnly Property SelectedItem As ListboxItem
            Get
                Return TryCast(MyBase.SelectedItem, ListboxItem)
            End Get
        End Property

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            MyBase.OnClick(e)
            Dim P = PointToClient(MousePosition)
            RaiseEvent Click(Me, New GTA.MouseEventArgs(SWF.MouseButtons.Left, P.X, P.Y))
        End Sub

        ''' <summary>Host side: selects the item and clicks it, on the list's own thread.</summary>
        Public Sub ClickItem(ByVal Index As Integer)
            Invoke(Sub()
                       SelectedIndex = Index
                       OnClick(EventArgs.Empty)
                   End Sub)
        End Sub
    End Class

    Public Class Scrollbar
        Inherits SWF.VScrollBar

        Public Shadows Property Value As Integer
            Get
                Return MyBase.Value
            End Get
            Set(ByVal value As Integer)
                ' WinForms' VScrollBar.Value throws ArgumentOutOfRangeException for a value
                ' outside Minimum to Maximum. This setter instead raises Maximum to fit a larger
                ' value and lifts a smaller one up to Minimum.
                If value > Maximum Then Maximum = value
                MyBase.Value = System.Math.Max(value, Minimum)
            End Set
        End Property
    End Class

    Public Class Button
        Inherits SWF.Button
    End Class

    ''' <summary>Lets the user pick one ColorIndex from a list.</summary>
    Public Class ColorDialog
        Inherits SWF.Form

        Public Property AllowScrollbars As Boolean = True
        Private ReadOnly Colors As New SWF.ListBox With {.Dock = SWF.DockStyle.Fill}

        Public Sub New()
            Text = "Color"
            Dim Ok As New SWF.Button With {.Text = "OK", .Dock = SWF.DockStyle.Bottom, .DialogResult = SWF.DialogResult.OK}
            For Each C As ColorIndex In [Enum].GetValues(GetType(ColorIndex))
                Colors.Items.Add(C)
            Next
            Controls.Add(Colors)
            Controls.Add(Ok)
            AcceptButton = Ok
        End Sub

        Public Property SelectedColorGTA As ColorIndex
            Get
                Return If(Colors.SelectedItem Is Nothing, ColorIndex.Black, CType(Colors.SelectedItem, ColorIndex))
            End Get
            Set(ByVal value As ColorIndex)
                Colors.SelectedItem = value
            End Set
        End Property
    End Class

End Namespace
