' Stand-in for the BricsCAD host's Bricscad.Windows palette set: it holds its controls in a form,
' one tab each, and shows the form while it is visible. Written from the plug-in's calls.
Namespace Bricscad.Windows

    <Flags>
    Public Enum PaletteSetStyles
        ShowPropertiesMenu = 2
        ShowAutoHideButton = 4
        ShowCloseButton = 8
        NameEditable = 16
        ShowTabForSingle = 64
        UsePaletteNameAsTitleForSingle = 128
        Snappable = 32
    End Enum

    Partial Public Class PaletteSet
        Private ReadOnly m_Frm As System.Windows.Forms.Form
        Private ReadOnly m_Tab As New System.Windows.Forms.TabControl With {.Dock = System.Windows.Forms.DockStyle.Fill}
        Public ReadOnly Property Name As String
        Public ReadOnly Property Id As Guid
        ''' <summary>
        ''' Style and KeepFocus are only stored in this stub and change nothing about the form. In
        ''' the host's palette set, Style sets which buttons and title the palette shows, and
        ''' KeepFocus sets whether it keeps the input focus.
        ''' </summary>
        Public Property Style As PaletteSetStyles
        Public Property KeepFocus As Boolean
        Public Sub New(name As String, id As Guid)
            Me.Name = name
            Me.Id = id
            m_Frm = New System.Windows.Forms.Form With {.Text = name, .ShowInTaskbar = False}
            m_Frm.Controls.Add(m_Tab)
        End Sub
        Public Sub New(name As String)
            Me.New(name, Guid.NewGuid())
        End Sub
        Public Function Add(name As String, control As System.Windows.Forms.Control) As Integer
            Dim TabPag As New System.Windows.Forms.TabPage(name)
            control.Dock = System.Windows.Forms.DockStyle.Fill
            TabPag.Controls.Add(control)
            m_Tab.TabPages.Add(TabPag)
            Return m_Tab.TabPages.Count - 1
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return m_Tab.TabPages.Count
            End Get
        End Property
        ''' <summary>The control held on tab Index.</summary>
        Public Function StubControl(index As Integer) As System.Windows.Forms.Control
            Return m_Tab.TabPages(index).Controls(0)
        End Function
        Public Property MinimumSize As System.Drawing.Size
            Get
                Return m_Frm.MinimumSize
            End Get
            Set(value As System.Drawing.Size)
                m_Frm.MinimumSize = value
            End Set
        End Property
        Public Property Size As System.Drawing.Size
            Get
                Return m_Frm.Size
            End Get
            Set(value As System.Drawing.Size)
                m_Frm.Size = value
            End Set
        End Property
        Public Property Visible As Boolean
            Get
                Return m_Frm.Visible
            End Get
            Set(value As Boolean)
                m_Frm.Visible = value
            End Set
        End Property
        Public Property Text As String
            Get
                Return m_Frm.Text
            End Get
            Set(value As String)
                m_Frm.Text = value
            End Set
        End Property
    End Class

End Namespace
