' Builds a pipe network in the drawing and reads it back. Pipes are drawn as two-line multilines
' and structures as block inserts, and each is tagged with "DSMW_UPDATE" extended data (a type
' marker) plus named values stored under "DSMW_XDATA". GetPipeInfo and GetStructInfo undo what
' AddPipe2D and AddStructure2D write, so key names and extended-data order must stay matched
' between them. The 3D solids or thick circles are drawn from those objects and tagged with
' PipThrSig and the handle of their 2D source, which is how Remove3D finds them. Most calls open
' objects through the shared ActDbs, ActTrn and ActSpc, so they need an open transaction.
Imports Teigha.DatabaseServices : Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports Teigha.BoundaryRepresentation

#If nanoCAD Then
Imports HostMgd.ApplicationServices : Imports HostMgd.EditorInput
Imports HostMgd.Runtime
#End If

Module ComPipes

    ''' <summary>
    ''' Marker strings are written as the first 1000 value after the application name, so each
    ''' tagged entity records what kind of object it is; GetPipeInfo only fills a NetPipe when it
    ''' finds Pip2Ds there.
    ''' </summary>
    Const Str2Ds As String = "PS2"
    Const Pip2Ds As String = "PP2"

    Const Str3Ds As String = "PS3"
    Const Pip3Ds As String = "PP3"

    ''' <summary>
    ''' Group-name prefix for networks. NetworkList strips exactly five characters with
    ''' Substring(5), so a prefix of another length needs that call changed to match.
    ''' </summary>
    Const PipPre As String = "DSPN_"
    ''' <summary>
    ''' Registered application name written on every 3D entity made here. Remove3D selects on it, so
    ''' both must use the same value.
    ''' </summary>
    Const PipThrSig As String = "DSMW_PIPE3D"

    ''' <summary>
    ''' One group per network holds the structures and the pipes; for example, NetNam "Main" makes
    ''' the group "DSPN_Main".
    ''' </summary>
    Public Sub NetworkAdd(NetNam As String, StrLst As List(Of ObjectId), PipLst As List(Of ObjectId))
        Dim NewGrp As Group = GroupAdd(PipPre & NetNam, "Added " & Now.ToString)
        AddObjectIds(NewGrp, StrLst.ToArray)
        AddObjectIds(NewGrp, PipLst.ToArray)
    End Sub

    ''' <summary>
    ''' The prefix test runs on the upper-cased name, but the returned suffix keeps its original
    ''' case. For example, "dspn_Main" matches and yields "Main", and the list is then sorted by
    ''' SortNumericAlpha.
    ''' </summary>
    Public Function NetworkList() As List(Of String)
        Dim NetLst As List(Of String) = New List(Of String)
        Dim GrpDic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
        For Each Ent As System.Collections.DictionaryEntry In GrpDic
            Dim GrPip As Group = Ent.Value.GetObject(OpenMode.ForRead)
            If GrPip.Name.ToUpper.StartsWith(PipPre) Then NetLst.Add(GrPip.Name.Substring(5))
        Next Ent
        SortNumericAlpha(NetLst)
        Return NetLst
    End Function

    ''' <summary>
    ''' Draws one straight pipe between its begin and end points and attaches the link and property
    ''' data that GetPipeInfo expects.
    ''' </summary>
    Public Function AddPipe2D(PipObj As NetPipe) As Mline
        Dim MleSytNam As String = "DSMW_PIPELINE"
        Dim MleSytOid As ObjectId = ObjectId.Null
        Dim MleSytDic As DBDictionary = ActTrn.GetObject(ActDbs.MLStyleDictionaryId, OpenMode.ForRead)
        Dim CurSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
        ' The multiline style is created the first time only; later calls reuse the stored style
        ' by name.
        If MleSytDic.Contains(MleSytNam) = False Then
            MleSytDic.UpgradeOpen()
            Dim MleSty As MlineStyle = New MlineStyle
            MleSty.Name = MleSytNam
            MleSty.Description = "Added " & Now
            ' Angles are in radians, and 1.570795 is about 90 degrees, so the ends are cut square
            ' across the pipe.
            MleSty.EndAngle = 1.570795
            MleSty.StartAngle = 1.570795
            MleSty.StartInnerArcs = False
            MleSty.EndInnerArcs = False
            MleSty.StartSquareCap = True
            MleSty.EndSquareCap = True
            MleSty.StartRoundCap = False
            MleSty.EndRoundCap = False
            MleSty.Filled = False
            MleSytDic.SetAt(MleSytNam, MleSty)
            ActTrn.AddNewlyCreatedDBObject(MleSty, True)
            Dim ContOid As ObjectId = SymbolUtilityServices.GetLinetypeContinuousId(ActDbs)
            ' The two elements sit at offsets +1 and -1, and Mline Scale multiplies them. With
            ' PipSiz 0.5 the lines sit 0.5 either side of the centreline, 1.0 apart.
            Dim MseUpp As MlineStyleElement = New MlineStyleElement(1.0, ByLayerColor, ContOid)
            MleSty.Elements.Add(MseUpp, True)
            Dim MseLow As MlineStyleElement = New MlineStyleElement(-1.0, ByLayerColor, ContOid)
            MleSty.Elements.Add(MseLow, True)
            MleSytOid = MleSty.ObjectId
        Else
            MleSytOid = MleSytDic.Item(MleSytNam)
        End If
        Dim MleObj As Mline = New Mline
        MleObj.SetDatabaseDefaults()
        MleObj.Style = MleSytOid
        MleObj.Scale = PipObj.PipSiz
        MleObj.Normal = Vector3d.ZAxis
        ' Zero justification centres the line pair on the vertices, so the begin and end points
        ' stay on the pipe axis.
        MleObj.Justification = MlineJustification.Zero
        MleObj.AppendSegment(To3D(PipObj.BegPnt))
        MleObj.AppendSegment(To3D(PipObj.EndPnt))
        MleObj.IsClosed = False
        CurSpc.AppendEntity(MleObj)
        ActTrn.AddNewlyCreatedDBObject(MleObj, True)
        RegAppAdd(ActDbs, "DSMW_UPDATE")
        ' The order here is application name, "PP2", begin structure handle, then end structure
        ' handle. GetPipeInfo reads indexes 1, 2 and 3, so this order must not change.
        Dim Rbf As ResultBuffer = New ResultBuffer()
        Rbf.Add(New TypedValue(1001, "DSMW_UPDATE"))
        Rbf.Add(New TypedValue(1000, Pip2Ds))
        Rbf.Add(New TypedValue(1005, PipObj.BegOid.Handle))
        Rbf.Add(New TypedValue(1005, PipObj.EndOid.Handle))
        MleObj.XData = Rbf
        ' These keys are the ones GetPipeInfo looks up; a renamed key there silently leaves that
        ' field unset.
        Dim NewDic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        NewDic.Add("NAME", PipObj.PipNam)
        NewDic.Add("DESC", PipObj.PipDes)
        NewDic.Add("BEGINV", PipObj.BegInv)
        NewDic.Add("ENDINV", PipObj.EndInv)
        NewDic.Add("PIPMAT", PipObj.PipMat)
        NewDic.Add("PIPTHK", PipObj.PipThk)
        NewDic.Add("TYPNAM", PipObj.TypNam)
        SetExtended(MleObj, NewDic, "DSMW_XDATA")
        Return MleObj
    End Function

    ''' <summary>
    ''' Only cylinder pipes are drawn; any other TypNam returns ObjectId.Null. The circle's centre
    ''' uses the invert as Z, and its normal points from the begin centre toward the end centre, so
    ''' extrusion or thickness runs along the pipe.
    ''' </summary>
    Public Function AddPipe3D(PipObj As NetPipe, DrwMod As Draw3dMode) As ObjectId
        Dim NewEnt As Entity = Nothing
        'only does cylinders for now
        If PipObj.TypNam = "Cylinder" Then
            Dim CenFrm As Point3d = To3D(PipObj.BegPnt, PipObj.BegInv)
            Dim CenTo As Point3d = To3D(PipObj.EndPnt, PipObj.EndInv)
            Dim NewCir As Circle = New Circle()
            NewCir.Center = CenFrm
            NewCir.Radius = PipObj.PipSiz
            NewCir.Normal = CenFrm.GetVectorTo(CenTo)
            If DrwMod = Draw3dMode.UseSol Then
                Dim CurCrv As DBObjectCollection = New DBObjectCollection
                CurCrv.Add(NewCir)
                Using NewReg As DBObjectCollection = Region.CreateFromCurves(CurCrv)
                    Dim NewSol As Solid3d = New Solid3d
                    ' The region made from the circle is extruded by the centre-to-centre distance
                    ' with no taper.
                    NewSol.Extrude(NewReg(0), Distance(CenFrm, CenTo, True), 0.0)
                    ActSpc.AppendEntity(NewSol)
                    ActTrn.AddNewlyCreatedDBObject(NewSol, True)
                    NewEnt = NewSol
                End Using
                ' The circle only served to build the region and was never added to the database,
                ' so it is disposed here.
                NewCir.Dispose()
            ElseIf DrwMod = Draw3dMode.UseCir Then
                NewCir.Thickness = Distance(CenFrm, CenTo, True)
                ActSpc.AppendEntity(NewCir)
                ActTrn.AddNewlyCreatedDBObject(NewCir, True)
                ' The circle is lifted in Z by PipSiz minus PipThk; for example, PipSiz 0.5 and
                ' PipThk 0.1 raise it 0.4.
                Dim NewVtr As Vector3d = New Vector3d(0, 0, PipObj.PipSiz - PipObj.PipThk)
                NewCir.TransformBy(Matrix3d.Displacement(NewVtr))
                NewEnt = NewCir
            End If
            ' Index 2 of this extended data holds the 2D pipe's handle, which is how Remove3D ties
            ' the 3D entity back to its source.
            RegAppAdd(ActDbs, PipThrSig)
            Dim Rbf As ResultBuffer = New ResultBuffer()
            Rbf.Add(New TypedValue(1001, PipThrSig))
            Rbf.Add(New TypedValue(1000, Pip3Ds))
            Rbf.Add(New TypedValue(1005, PipObj.PipOid.Handle))
            NewEnt.XData = Rbf
        End If
        If NewEnt Is Nothing Then Return ObjectId.Null
        Return NewEnt.ObjectId
    End Function

    ''' <summary>
    ''' Rebuilds a NetPipe from a multiline made by AddPipe2D. A multiline without "DSMW_UPDATE"
    ''' data, or with another marker, comes back as an empty NetPipe.
    ''' </summary>
    Public Function GetPipeInfo(MleObj As Mline) As NetPipe
        Dim OutPut As NetPipe = New NetPipe()
        Dim RbfSup As ResultBuffer = MleObj.GetXDataForApplication("DSMW_UPDATE")
        If RbfSup Is Nothing Then Return OutPut
        Dim rbSup As Array = RbfSup.AsArray()
        If CStr(CType(rbSup(1), TypedValue).Value) = Pip2Ds Then
            OutPut.PipOid = MleObj.ObjectId
            ' Vertices 0 and 1 are read because AddPipe2D appends exactly two segments.
            OutPut.BegPnt = To2D(MleObj.VertexAt(0))
            OutPut.EndPnt = To2D(MleObj.VertexAt(1))
            OutPut.BegOid = ObjMix2Oid(CType(rbSup(2), TypedValue).Value.ToString)
            OutPut.EndOid = ObjMix2Oid(CType(rbSup(3), TypedValue).Value.ToString)
            ' Begin and end structure names come from the NAME attribute on the linked structure
            ' inserts, which AddStructure2D sets.
            Dim BegDic As Dictionary(Of String, String) = GetAttributes(OutPut.BegOid.GetObject(OpenMode.ForRead))
            If BegDic.ContainsKey("NAME") Then OutPut.BegStr = BegDic.Item("NAME")
            Dim EndDic As Dictionary(Of String, String) = GetAttributes(OutPut.EndOid.GetObject(OpenMode.ForRead))
            If EndDic.ContainsKey("NAME") Then OutPut.EndStr = EndDic.Item("NAME")
            Dim NewDic As Dictionary(Of String, String) = GetExtended(MleObj, "DSMW_XDATA")
            If NewDic.ContainsKey("NAME") Then OutPut.PipNam = NewDic.Item("NAME")
            If NewDic.ContainsKey("DESC") Then OutPut.PipDes = NewDic.Item("DESC")
            If NewDic.ContainsKey("BEGINV") Then OutPut.BegInv = NewDic.Item("BEGINV")
            If NewDic.ContainsKey("ENDINV") Then OutPut.EndInv = NewDic.Item("ENDINV")
            If NewDic.ContainsKey("PIPMAT") Then OutPut.PipMat = NewDic.Item("PIPMAT")
            If NewDic.ContainsKey("PIPTHK") Then OutPut.PipThk = NewDic.Item("PIPTHK")
            If NewDic.ContainsKey("TYPNAM") Then OutPut.TypNam = NewDic.Item("TYPNAM")
            ' Size is taken back from the multiline Scale only for cylinders, reversing how
            ' AddPipe2D set Scale from PipSiz.
            If OutPut.TypNam = "Cylinder" Then OutPut.PipSiz = MleObj.Scale
        End If
        Return OutPut
    End Function

    ''' <summary>
    ''' Asks the user for entities of the AECC_PIPE or AECC_GRAPH_PROFILE_NETWORK_PART types only.
    ''' </summary>
    Public Function SelectPipes(CurEdt As Editor) As List(Of ObjectId)
        Dim OutLst As List(Of ObjectId) = New List(Of ObjectId)
        Dim FilLst As New List(Of TypedValue)
        FilLst.Add(New TypedValue(DxfCode.Start, "AECC_PIPE,AECC_GRAPH_PROFILE_NETWORK_PART"))
        Dim TypFil As SelectionFilter = New SelectionFilter(FilLst.ToArray)
        Dim SymRes As PromptSelectionResult = ActEdt.GetSelection(TypFil)
        If SymRes.Status = PromptStatus.OK Then
            Using CurTsn As Transaction = ActDbs.TransactionManager.StartTransaction
                For Each CurOid As ObjectId In SymRes.Value.GetObjectIds
                    Dim CurPip As Entity = CurOid.GetObject(OpenMode.ForRead)
                Next CurOid
                CurTsn.Commit()
            End Using
        End If
        Return OutLst
    End Function

    ''' <summary>
    ''' Inserts the round structure block at the rim location, scaled by diameter and rotated by
    ''' angle. It then stores the structure's properties for GetStructInfo.
    ''' </summary>
    Public Function AddStructure2D(StrObj As NetStructure) As BlockReference
        Dim SymNam As String = "StructRound"
        Dim SymBlk As BlockTableRecord = Nothing
        ' The "StructRound" block definition is built from its string descriptions once; later
        ' calls open the existing record.
        If BlockList(ActDbs, False, False).Contains(SymNam) = False Then
            Dim SymOid As ObjectId = BlockAdd(ActDbs, SymNam)
            SymBlk = SymOid.GetObject(OpenMode.ForWrite)
            Dim symLst As List(Of String) = New List(Of String)
            symLst.Add("WO,CI,1.0,10.0")
            symLst.Add("LC,0,0.0,0.0,0.50")
            symLst.Add("LC,0,0.0,0.0,1.00")
            symLst.Add("TA,0,2.0,-0.5,NAME,1.0,BL")
            AddStrings(SymBlk, symLst)
        Else
            SymBlk = BlockRecByName(ActDbs, SymNam, OpenMode.ForRead)
        End If
        Dim CurSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
        Dim NewDic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        NewDic.Add("NAME", StrObj.StrNam)
        ' The NAME attribute set here is what GetPipeInfo reads to name a pipe's begin and end
        ' structures.
        Dim StrInt As BlockReference = AddInsert(CurSpc, SymBlk, To3D(StrObj.RimLoc), StrObj.StrDia, StrObj.StrAng, NewDic)
        RegAppAdd(ActDbs, "DSMW_UPDATE")
        Dim Rbf As ResultBuffer = New ResultBuffer()
        Rbf.Add(New TypedValue(1001, "DSMW_UPDATE"))
        ' Structures carry only the "PS2" marker, with no handles, unlike pipes.
        Rbf.Add(New TypedValue(1000, Str2Ds))
        StrInt.XData = Rbf
        ' These keys must match the ones GetStructInfo looks up.
        Dim NewTbl As Dictionary(Of String, String) = New Dictionary(Of String, String)
        NewTbl.Add("NAME", StrObj.StrNam)
        NewTbl.Add("DESC", StrObj.StrDes)
        NewTbl.Add("INVINN", StrObj.InvInn)
        NewTbl.Add("INVOUT", StrObj.InvOut)
        NewTbl.Add("STRMAT", StrObj.StrMat)
        NewTbl.Add("STRTHK", StrObj.StrThk)
        NewTbl.Add("RIMELV", StrObj.RimElv)
        NewTbl.Add("SMPELV", StrObj.SmpElv)
        NewTbl.Add("TYPNAM", StrObj.TypNam)
        SetExtended(StrInt, NewTbl, "DSMW_XDATA")
        Return StrInt
    End Function

    ''' <summary>
    ''' Draws a cylinder standing between the rim and sump elevations at the structure's XY
    ''' position. It returns a null ObjectId when nothing is drawn.
    ''' </summary>
    Public Function AddStructure3D(StrObj As NetStructure, DrwMod As Draw3dMode) As ObjectId
        Dim NewOid As ObjectId = Nothing
        Dim RimPnt As Point3d = New Point3d(StrObj.RimLoc.X, StrObj.RimLoc.Y, StrObj.RimElv)
        Dim SmpPnt As Point3d = New Point3d(StrObj.RimLoc.X, StrObj.RimLoc.Y, StrObj.SmpElv)
        Dim NewEnt As Entity = Nothing
        'only does cylinders for now
        If StrObj.TypNam = "Cylinder" Then
            If DrwMod = Draw3dMode.UseSol Then
                Dim SymSol As Solid3d = New Solid3d
                ' A frustum with equal radii is a cylinder, and its height is the rim-to-sump
                ' drop.
                SymSol.CreateFrustum(Math.Abs(RimPnt.Z - SmpPnt.Z), StrObj.StrDia * 0.5, StrObj.StrDia * 0.5, StrObj.StrDia * 0.5)
                ' The frustum is built centred on the origin, so it is moved to the midpoint
                ' elevation. For example, rim 100 and sump 94 give height 6, centred at Z 97.
                Dim VtrMov As Vector3d = New Vector3d(RimPnt.X, RimPnt.Y, StrObj.RimElv - ((StrObj.RimElv - StrObj.SmpElv) * 0.5))
                SymSol.TransformBy(Matrix3d.Displacement(VtrMov))
                ActSpc.AppendEntity(SymSol)
                ActTrn.AddNewlyCreatedDBObject(SymSol, True)
                NewEnt = SymSol
            ElseIf DrwMod = Draw3dMode.UseCir Then
                Dim SymCir As Circle = AddCircle(ActSpc, RimPnt, StrObj.StrDia * 0.5)
                ' Negative thickness extends the circle down from the rim; rim 100 and sump 94
                ' give a thickness of -6.
                SymCir.Thickness = -(RimPnt.Z - SmpPnt.Z)
                NewEnt = SymCir
            End If
        End If
        If NewEnt Is Nothing = False Then
            RegAppAdd(ActDbs, PipThrSig)
            Dim Rbf As ResultBuffer = New ResultBuffer()
            Rbf.Add(New TypedValue(1001, PipThrSig))
            Rbf.Add(New TypedValue(1000, Str3Ds))
            ' The same layout as the 3D pipes, with the source handle at index 2, so Remove3D
            ' handles both kinds alike.
            Rbf.Add(New TypedValue(1005, StrObj.StrOid.Handle))
            NewEnt.XData = Rbf
            NewOid = NewEnt.ObjectId
        End If
        Return NewOid
    End Function

    ''' <summary>
    ''' Rebuilds a NetStructure from an insert made by AddStructure2D, reading geometry from the
    ''' insert and properties from "DSMW_XDATA".
    ''' </summary>
    Public Function GetStructInfo(BlkRef As BlockReference) As NetStructure
        Dim OutPut As NetStructure = New NetStructure
        OutPut.StrOid = BlkRef.ObjectId
        OutPut.StrAng = ToDegrees(BlkRef.Rotation)
        OutPut.RimLoc = To2D(BlkRef.Position)
        ' Position Z is only a fallback; a stored RIMELV value replaces it.
        OutPut.RimElv = BlkRef.Position.Z
        Dim NewDic As Dictionary(Of String, String) = GetExtended(BlkRef, "DSMW_XDATA")
        If NewDic.ContainsKey("NAME") Then OutPut.StrNam = NewDic.Item("NAME")
        If NewDic.ContainsKey("DESC") Then OutPut.StrDes = NewDic.Item("DESC")
        If NewDic.ContainsKey("INVINN") Then OutPut.InvInn = NewDic.Item("INVINN")
        If NewDic.ContainsKey("INVOUT") Then OutPut.InvOut = NewDic.Item("INVOUT")
        If NewDic.ContainsKey("STRMAT") Then OutPut.StrMat = NewDic.Item("STRMAT")
        If NewDic.ContainsKey("STRTHK") Then OutPut.StrThk = NewDic.Item("STRTHK")
        If NewDic.ContainsKey("RIMELV") Then OutPut.RimElv = NewDic.Item("RIMELV")
        If NewDic.ContainsKey("SMPELV") Then OutPut.SmpElv = NewDic.Item("SMPELV")
        If NewDic.ContainsKey("TYPNAM") Then OutPut.TypNam = NewDic.Item("TYPNAM")
        If OutPut.TypNam = "Cylinder" Then
            ' Size comes back from the scale factors, reversing the scale AddStructure2D gave the
            ' insert.
            OutPut.StrDia = BlkRef.ScaleFactors.X
        ElseIf OutPut.TypNam = "Rectangle" Then
            OutPut.StrLen = BlkRef.ScaleFactors.X : OutPut.StrWid = BlkRef.ScaleFactors.Y
        End If
        Return OutPut
    End Function

    Public Function SelectStructures(CurEdt As Editor) As List(Of ObjectId)
        Dim OutLst As List(Of ObjectId) = New List(Of ObjectId)
        Return OutLst
    End Function

    ''' <summary>
    ''' Erases every 3D pipe or structure entity whose source 2D object is in RefLst. The objects
    ''' are opened through ObjectId.GetObject, so the caller must have a transaction open.
    ''' </summary>
    Public Sub Remove3D(RefLst As List(Of ObjectId))
        Dim FilLst As New List(Of TypedValue)
        FilLst.Add(New TypedValue(DxfCode.Start, "3DSOLID,CIRCLE"))
        FilLst.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, PipThrSig))
        Dim TypFil As SelectionFilter = New SelectionFilter(FilLst.ToArray)
        ' SelectAll searches the whole drawing, not just the current selection, for circles and
        ' solids tagged with PipThrSig.
        Dim SymRes As PromptSelectionResult = ActEdt.SelectAll(TypFil)
        If SymRes.Status = PromptStatus.OK Then
            For Each CurOid As ObjectId In SymRes.Value.GetObjectIds
                Dim CurSol As Entity = CurOid.GetObject(OpenMode.ForRead)
                Dim rbSup As Array = CurSol.GetXDataForApplication(PipThrSig).AsArray()
                If rbSup.Length > 0 Then
                    ' Index 2 is the source handle written by AddPipe3D or AddStructure3D, after
                    ' the application name and the marker.
                    Dim ThrOid As ObjectId = ObjMix2Oid(rbSup(2).Value)
                    If RefLst.Contains(ThrOid) = True Then
                        CurSol.UpgradeOpen()
                        CurSol.Erase()
                    End If
                End If
            Next CurOid
        End If
    End Sub

    Public Function SelectParts(CurEdt As Editor) As List(Of ObjectId)
        Dim OutLst As List(Of ObjectId) = New List(Of ObjectId)
        Return OutLst
    End Function

End Module
