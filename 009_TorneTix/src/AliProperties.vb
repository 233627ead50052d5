' A form that lets the user pick a polyline alignment in the drawing, shows its name, description
' and beginning station, and saves the edited values. On load it prompts for a polyline, fills the
' fields from Alignments.GetInfo and enables Accept; if the prompt fails or is cancelled, the form
' closes. Accept checks the name against Alignments.GetList and writes through Alignments.SetInfo.
' The AliInf record carries the selected alignment from load to accept.
Imports LndXML

Imports BAS = Bricscad.ApplicationServices
Imports BDB = Bricscad.DatabaseServices
Imports BEI = Bricscad.EditorInput
Imports BGs = Bricscad.Geometry
Imports BRx = Bricscad.Runtime
Imports TDB = Teigha.DatabaseServices
Imports TGe = Teigha.Geometry
Imports TRx = Teigha.Runtime
Imports TBR = Teigha.BoundaryRepresentation

Public Class AliProperties

    ''' <summary>
    ''' Starts as an empty record and is replaced by the record read for the selected entity during
    ''' load.
    ''' </summary>
    Private AliInf As Alignments.AlignInfo = New Alignments.AlignInfo
    ''' <summary>
    ''' Key passed to ShowHelp to pick this dialog's help topic.
    ''' </summary>
    Private ObjKey As String = "AliSetPrp"

    Private Sub Accept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Accept.Click
        If IsValid(AliNam.Text) Then
            Using Tr As TDB.Transaction = ActDbs.TransactionManager.StartTransaction
                Dim BlkTr As TDB.BlockTableRecord = ModelSpace(ActDbs, TDB.OpenMode.ForWrite)
                Dim Msg As String = ""
                Dim Lst As List(Of String) = Alignments.GetList
                'Very Beginning of Validation Set Error Message if Name Exists
                If Not AliInf.ValAli And Lst.Contains(AliNam.Text, StringComparer.OrdinalIgnoreCase) Then
                    Msg = "Name Already Exists"
                ElseIf AliInf.ValAli Then
                    'Firstly getting name and its ucase 
                    If AliInf.AliNam.ToUpper <> AliNam.Text.ToUpper And Lst.Contains(AliNam.Text, StringComparer.OrdinalIgnoreCase) Then
                        Msg = "Name Already Exists"
                    End If
                End If

                ' An empty message means the name passed both checks; otherwise the transaction is
                ' disposed without a commit and the form stays open for correction.
                If Msg = "" Then
                    'Nam Checked
                    If AliInf.HorOid.ObjectClass.DxfName = "LWPOLYLINE" Then
                        'Setting New Name
                        AliInf.AliNam = AliNam.Text
                        'Setting Description
                        AliInf.AliDes = AliDes.Text
                        AliInf.BegSta = ToDouble(AliBeg.Text)
                        Alignments.SetInfo(AliInf)
                    End If

                    Tr.Commit()
                    Me.Close()
                Else
                    MsgBox(Msg, MsgBoxStyle.Exclamation, "MapWorks")
                End If
            End Using
        Else 'Cannot Name Blank
            MsgBox("Name Cannot Be Blank", MsgBoxStyle.Exclamation, "MapWorks")
        End If

    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        Me.Close()
    End Sub

    Private Sub ShoHlp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShoHlp.Click
        ShowHelp(ActEdt, ObjKey)
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        If DarkTheme(ActEdt) Then SetDark(Me)

        If Not Diagnostics.Debugger.IsAttached Then Me.Text = "MapWorks " & Me.Text

        'Defining the Prompt Opyions
        Dim PepAli As New BEI.PromptEntityOptions(vbLf & "DS> Select Alignment: ")
        'Setting the Error Message
        PepAli.SetRejectMessage(vbLf & "DS> Selection Error, No Alignment Selected !")
        'Adding the Allowed Object Types
        PepAli.AddAllowedClass(GetType(TDB.Polyline), True)
        'Getting the User Selection
        Dim Psr As BEI.PromptEntityResult = ActEdt.GetEntity(PepAli)
        'Checking if Exists Selection Status
        If Psr.Status = BEI.PromptStatus.[OK] Then
            Using Tr As TDB.Transaction = ActDbs.TransactionManager.StartTransaction
                AliInf = Alignments.GetInfo(Psr.ObjectId)
                Me.AliNam.Text = AliInf.AliNam
                Me.AliDes.Text = AliInf.AliDes
                Me.AliBeg.Text = AliInf.BegSta.ToString
            End Using
            Me.Accept.Enabled = True
            Me.AliNam.Focus()
        Else
            ' Makes the form invisible and lets pending window messages run, so it closes without
            ' showing its fields.
            Me.Opacity = 0
            DoEvents()
            Me.Close()
        End If
    End Sub


End Class
