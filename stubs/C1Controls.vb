' Stand-in for the ComponentOne controls that the designers use (C1DockingTab, C1FlexGridClassic,
' C1SizerLight), which can't be had here. The tabs are Windows Forms tabs, the grid keeps its
' cells in a Windows Forms ListView (row 0 is the header); the rest only keeps what is set.
Imports System.ComponentModel

Namespace Global.C1.Win.C1Command
    ''' <summary>
    ''' These enums hold only the one member each that the designers set, whereas the ComponentOne
    ''' enums have many more; other values exist here only as numbers.
    ''' </summary>
    Public Enum ButtonLayoutEnum
        TextOnly = 1
    End Enum

    Public Enum TabStyleEnum
        Office2007 = 7
    End Enum

    Public Enum VisualStyle
        Office2007Blue
    End Enum

    Public Class C1DockingTab
        Inherits TabControl
        Implements ISupportInitialize

        Public Property SelectedTabBold As Boolean
        Public Property TabAreaBorder As Boolean
        Public Property TabLayout As ButtonLayoutEnum
        Public Property TabStyle As TabStyleEnum
        Public Property VisualStyle As VisualStyle
        Public Property VisualStyleBase As VisualStyle

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class C1DockingTabPage
        Inherits TabPage
        Public Property CaptionText As String
    End Class
End Namespace

Namespace Global.C1.Win.C1FlexGrid
    Public Enum VisualStyle
        Office2010Blue
    End Enum
End Namespace

Namespace Global.C1.Win.C1FlexGrid.Classic
    Public Enum SelModeSettings
        flexSelectionByRow = 1
    End Enum

    Public Class C1FlexGridClassic
        Inherits ListView
        Implements ISupportInitialize

        Public Sub New()
            View = System.Windows.Forms.View.Details
            FullRowSelect = True
            GridLines = True
        End Sub

        ''' <summary>
        ''' ColumnInfo, StyleInfo, VisualStyle and the other layout properties of this grid are only
        ''' stored and change nothing on screen, whereas the ComponentOne grid applies them to its
        ''' columns and look.
        ''' </summary>
        Public Property ColumnInfo As String
        Public Property ExtendLastCol As Boolean
        Public Property FixedCols As Integer
        Public Property GridColorFixed As Color
        Public Property NodeClosedPicture As Image
        Public Property NodeOpenPicture As Image
        Public Property OutlineCol As Integer
        Public Property RowHeightMin As Integer
        Public Property SelectionMode As SelModeSettings
        Public Property StyleInfo As String
        Public Property TreeColor As Color
        Public Property VisualStyle As C1.Win.C1FlexGrid.VisualStyle

        ''' <summary>Rows with the header row: Rows = 1 leaves only the header.</summary>
        Public Property Rows As Integer
            Get
                Return Items.Count + 1
            End Get
            Set(value As Integer)
                ' Rows below 1 still leave the header columns in place and the getter never goes
                ' under 1, unlike the ComponentOne grid, where Rows = 0 leaves no row at all.
                Do While Items.Count > Math.Max(value - 1, 0)
                    Items.RemoveAt(Items.Count - 1)
                Loop
                Do While Items.Count < value - 1
                    Items.Add("")
                Loop
            End Set
        End Property

        Public Property Cols As Integer
            Get
                Return Columns.Count
            End Get
            Set(value As Integer)
                Do While Columns.Count > Math.Max(value, 0)
                    Columns.RemoveAt(Columns.Count - 1)
                Loop
                Do While Columns.Count < value
                    Columns.Add("")
                Loop
            End Set
        End Property

        Public Property TextMatrix(ByVal row As Integer, ByVal col As Integer) As String
            Get
                If row = 0 Then Return Columns(col).Text
                Dim item As ListViewItem = Items(row - 1)
                If col < item.SubItems.Count Then Return item.SubItems(col).Text
                Return ""
            End Get
            Set(value As String)
                If row = 0 Then
                    Columns(col).Text = value
                    Exit Property
                End If
                Dim item As ListViewItem = Items(row - 1)
                Do While item.SubItems.Count <= col
                    item.SubItems.Add("")
                Loop
                item.SubItems(col).Text = value
            End Set
        End Property

        Public Property ColWidth(ByVal col As Integer) As Integer
            Get
                Return Columns(col).Width
            End Get
            Set(value As Integer)
                Columns(col).Width = value
            End Set
        End Property

        ''' <summary>Adds a row whose cells are the tab-separated parts of psItem.</summary>
        Public Sub AddItem(ByVal psItem As String)
            Items.Add(New ListViewItem(Split(psItem, vbTab)))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace Global.C1.Win.C1Sizer
    Public Class C1SizerLight
        Inherits Component
        Implements ISupportInitialize

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property ResizeFonts As Boolean

        ''' <summary>
        ''' Empty body: the form's controls and fonts are never resized, whereas C1SizerLight lays
        ''' them out again as the form changes size.
        ''' </summary>
        Public Sub SetAutoResize(ByVal form As Form, ByVal value As Boolean)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace

Namespace Global.AxVSPrinter8Lib
    ''' <summary>Stand-in for the VSPrinter ActiveX control (no COM here); fmMain keeps it hidden.</summary>
    Public Class AxVSPrinter
        Inherits Control
        Implements ISupportInitialize

        Public Property OcxState As AxHost.State

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
End Namespace
