' Declares the controls and private state of a Windows Forms dialog, hosted in a CAD add-in, that
' edits a list of SurveyPoint records. It has combo boxes, check boxes, a toolbar, progress bars
' and a grid with one check box column followed by many text columns. The constructor builds the
' controls through InitializeComponent. The Dispose override releases the designer's component
' container before the base form tears down its window. Four private fields hold the form's
' working state: a file path, a key string, the point list and a caption.
Imports System.Math
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Windows
Imports Teigha
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PntAddTraverse
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            ' When disposing is False, the call comes from the finalizer and other managed objects
            ' must not be touched. The container can also be Nothing if no designer component ever
            ' needed it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base Form call releases the window handle and the child controls in its Controls
            ' collection, so it must run on both paths.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses in the rest of the class bind to these controls. Friend
    ''' access also exposes them to other code in the same assembly.
    ''' </summary>
    Friend WithEvents PltTl2 As System.Windows.Forms.ComboBox
    Friend WithEvents PltTrp As System.Windows.Forms.CheckBox
    Friend WithEvents PltTp1 As System.Windows.Forms.ComboBox
    Friend WithEvents PltSsp As System.Windows.Forms.CheckBox
    Friend WithEvents PltSp1 As System.Windows.Forms.ComboBox
    Friend WithEvents PltSl2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PltBeg As System.Windows.Forms.Button
    ''' <summary>
    ''' These menu items sit under the ColMnu drop-down button, and separators split them into
    ''' groups.
    ''' </summary>
    Friend WithEvents ColMnu As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ColBsp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColVer As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColIns As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColRod As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColDes As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SepThr As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ColNor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColEas As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColElv As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColSe1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ColSep2 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' The TableLayoutPanel fields arrange the group boxes and the controls inside them. Any
    ''' control added later has to be placed in one of these panels to appear in the layout.
    ''' </summary>
    Friend WithEvents BegLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents EndFrm As System.Windows.Forms.GroupBox
    Friend WithEvents EndLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents CmpFrm As System.Windows.Forms.GroupBox
    Friend WithEvents CmpLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents CmpFor As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents CloBar As System.Windows.Forms.ToolStrip
    Friend WithEvents CloLup As System.Windows.Forms.ToolStripButton
    Friend WithEvents CloLyo As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' The grid's columns are the fields declared from CloLpt and RecTog onward. RecTog is the only
    ''' check box column and the rest hold text, so numeric cells have to be parsed from strings.
    ''' </summary>
    Friend WithEvents CloGrd As System.Windows.Forms.DataGridView
    Friend WithEvents CloLpt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CloAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents CloDel As System.Windows.Forms.ToolStripButton
    Friend WithEvents CloIns As System.Windows.Forms.ToolStripButton
    Friend WithEvents CloClr As System.Windows.Forms.ToolStripButton
    Friend WithEvents OptLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents StaFrm As System.Windows.Forms.GroupBox
    Friend WithEvents StaLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ActPrc As System.Windows.Forms.Label
    ''' <summary>
    ''' Two progress bars, LinPro and PntPro, let long operations report progress at two separate
    ''' levels.
    ''' </summary>
    Friend WithEvents LinPro As System.Windows.Forms.ProgressBar
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents PntPro As System.Windows.Forms.ProgressBar
    Friend WithEvents ShoCom As System.Windows.Forms.ToolStripButton
    Friend WithEvents SepTwo As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TabSet As System.Windows.Forms.TabPage
    Friend WithEvents SetLyo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PrcEnt As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents AutRow As System.Windows.Forms.CheckBox
    Friend WithEvents WrkPan As System.Windows.Forms.Panel
    Friend WithEvents RecTog As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents OccPnt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ShtCod As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents AngTyp As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents BakPnt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents HorAng As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents VerAng As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SlpDis As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents InsHgt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RodHgt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents StoPnt As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RawNor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RawEas As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents RawElv As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents BalNor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents BalEas As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents BalElv As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents PntDes As System.Windows.Forms.DataGridViewTextBoxColumn

    ''' <summary>
    ''' CurFil stays Nothing until some code assigns a path, so readers must allow for that state.
    ''' </summary>
    Private CurFil As String
    Private ObjKey As String = "PntAddTrv"
    ''' <summary>
    ''' The list is created with the form and starts empty, so code can add or count entries without
    ''' checking for Nothing.
    ''' </summary>
    Private TrvPts As New List(Of SurveyPoint)
    ''' <summary>
    ''' FrmCap is typed As Object even though it holds a string, so using it as text needs a
    ''' conversion.
    ''' </summary>
    Private FrmCap As Object = "MapWorks Traverse Editor"

    ''' <summary>
    ''' In VB, field initializers run after the base constructor and before this body, so ObjKey,
    ''' TrvPts and FrmCap are already set when InitializeComponent creates the controls.
    ''' </summary>
    Sub New()
        InitializeComponent()
    End Sub
End Class
