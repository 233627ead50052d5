' Writes pipe networks into the active drawing and reads them back. Pipes are multilines and
' structures are block inserts. Each 2D entity carries DSMW_UPDATE xdata with a kind code at index
' 1, and pipes also carry the handles of their two end structures. The 3D builders make cylinders
' tagged under DSMW_PIPE3D with the source entity's handle at index 2, which is what Remove3D
' matches against. The methods open objects through ObjectId.GetObject, ActTrn and ActSpc, so a
' transaction must already be running on ActDbs when they are called. 2D entities must exist
' before their 3D copies, because the 3D tags store the 2D ids.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TBC = Teigha.BoundaryRepresentation
Imports TG = Teigha.Geometry

Module ComPipes

#Region "    Declarations"

    ''' <summary>
    ''' Kind codes are stored as the second xdata value, right after the application name. The
    ''' select and read methods compare index 1 against them.
    ''' </summary>
    Const Str2Ds As String = "PS2"
    Const Pip2Ds As String = "PP2"
    Const Str3Ds As String = "PS3"
    Const Pip3Ds As String = "PP3"
    ''' <summary>
    ''' NetworkList strips exactly five characters, which is the length of this prefix, so the two
    ''' must change together.
    ''' </summary>
    Const PipPre As String = "DSPN_"
    ''' <summary>
    ''' Registered application name for every 3D pipe and structure. Remove3D filters on it to find
    ''' what to erase.
    ''' </summary>
    Const PipThrSig As String = "DSMW_PIPE3D"

#End Region

#Region "    Network Stuff"

    ''' <summary>
    ''' Creates a group named prefix plus NetNam, described with the current time, and adds the
    ''' structure ids before the pipe ids.
    ''' </summary>
    Sub NetworkAdd(ByVal NetNam As String, ByVal StrLst As List(Of ObjectId), ByVal PipLst As List(Of ObjectId))

        Dim NewGrp As Group = SupExtGroup.GroupAdd(PipPre & NetNam, "Added " & Now.ToString)
        AddObjectIds(NewGrp, StrLst.ToArray)
        AddObjectIds(NewGrp, PipLst.ToArray)

    End Sub

    ''' <summary>
    ''' Walks the drawing's group dictionary and returns each network name without its prefix, for
    ''' example "DSPN_Main" becomes "Main". The name is upper-cased before the test, so a group
    ''' called "dspn_x" also matches and yields "x".
    ''' </summary>
    Function NetworkList() As List(Of String)

        Dim lstRes As New List(Of String)

        Dim Dic As DBDictionary = CType(ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead), DBDictionary)
        Dim DicEnt As System.Collections.DictionaryEntry
        For Each DicEnt In Dic
            Dim Grp = CType(DicEnt.Value.GetObject(OpenMode.ForRead), Group)
            If Grp.Name.ToUpper.StartsWith(PipPre) Then lstRes.Add(Grp.Name.Substring(5))
        Next
        SortNumericAlpha(lstRes)
        Return lstRes

    End Function

    ''' <summary>
    ''' Draws a pipe as a two-line multiline whose lines sit at offsets +1 and -1 times Scale.
    ''' Because Scale is PipSiz, a PipSiz of 0.5 gives lines at ±0.5, a width of 1.0 centred on the
    ''' path. The style is created only the first time it is needed.
    ''' </summary>
    Function AddPipe2D(ByVal PipObj As NetPipe) As Mline

        Dim StlNam As String = "DSMW_PIPELINE"
        Dim StlOid As ObjectId = ObjectId.Null

        Dim Dic As DBDictionary = CType(ActTrn.GetObject(ActDbs.MLStyleDictionaryId, OpenMode.ForRead), DBDictionary)
        Dim CurSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
        If Not (Dic.Contains(StlNam)) Then

            ' The dictionary was opened for read, so it must be upgraded before SetAt can add the
            ' style.
            Dic.UpgradeOpen()
            Dim NewSty As New MlineStyle()

            NewSty.Name = StlNam
            NewSty.Description = "Added " & Now
            ' Both end angles are close to a right angle in radians, so the square caps cross the
            ' pipe perpendicular to it.
            NewSty.EndAngle = 1.570795
            NewSty.StartAngle = 1.570795
            NewSty.StartInnerArcs = False
            NewSty.EndInnerArcs = False
            NewSty.StartSquareCap = True
            NewSty.EndSquareCap = True
            NewSty.StartRoundCap = False
            NewSty.EndRoundCap = False
            NewSty.Filled = False

            Dic.SetAt(StlNam, NewSty)
            ActTrn.AddNewlyCreatedDBObject(NewSty, True)

            Dim LtpId As ObjectId = SymbolUtilityServices.GetLinetypeContinuousId(ActDbs)

            Dim StpLin As New MlineStyleElement(1.0, ByLayerColor(), LtpId)
            NewSty.Elements.Add(StpLin, True)

            Dim EndLin As New MlineStyleElement(-1.0, ByLayerColor(), LtpId)
            NewSty.Elements.Add(EndLin, True)

            StlOid = NewSty.ObjectId

        Else

            ' Dictionary entries come back as Object and must be cast to the style's ObjectId.
            StlOid = CType(Dic.Item(StlNam), ObjectId)

        End If

        Dim MlnObj As New Mline()
        MlnObj.SetDatabaseDefaults()
        MlnObj.Style = StlOid
        MlnObj.Scale = PipObj.PipSiz
        MlnObj.Normal = Vector3d.ZAxis
        MlnObj.Justification = Teigha.DatabaseServices.MlineJustification.Zero ' Insertion point
        MlnObj.AppendSegment(To3D(PipObj.BegPnt)) ' point to draw through
        MlnObj.AppendSegment(To3D(PipObj.EndPnt)) ' point to draw through
        MlnObj.IsClosed = False
        CurSpc.AppendEntity(MlnObj)
        ActTrn.AddNewlyCreatedDBObject(MlnObj, True)

        ' The application name must be registered in the database before xdata under it can be
        ' attached.
        RegAppAdd(ActDbs, "DSMW_UPDATE")

        ' GetPipeInfo reads this xdata by position: index 1 is the PP2 kind, and indexes 2 and 3
        ' are the handles (code 1005) of the begin and end structures.
        Dim GxdBuf As New ResultBuffer
        GxdBuf.Add(New TypedValue(1001, "DSMW_UPDATE"))
        GxdBuf.Add(New TypedValue(1000, Pip2Ds))
        GxdBuf.Add(New TypedValue(1005, PipObj.BegOid.Handle))
        GxdBuf.Add(New TypedValue(1005, PipObj.EndOid.Handle))
        MlnObj.XData = GxdBuf

        ' The key names must match the ones GetPipeInfo looks up. The numeric fields are stored as
        ' text here and parsed back there with CDbl.
        Dim DicExt As New Dictionary(Of String, String)
        DicExt.Add("NAME", PipObj.PipNam)
        DicExt.Add("DESC", PipObj.PipDes)
        DicExt.Add("BEGINV", PipObj.BegInv)
        DicExt.Add("ENDINV", PipObj.EndInv)
        DicExt.Add("PIPMAT", PipObj.PipMat)
        DicExt.Add("PIPTHK", PipObj.PipThk)
        DicExt.Add("TYPNAM", PipObj.TypNam)
        MlnObj.SetExtended(DicExt, "DSMW_XDATA")

        Return MlnObj

    End Function

    ''' <summary>
    ''' Builds a 3D pipe only for the "Cylinder" type; for any other type it returns the default
    ''' null ObjectId. A circle of radius PipSiz sits at the begin point and elevation, with its
    ''' normal aimed at the end point. Extruding or thickening it along that normal by the
    ''' begin-to-end distance therefore runs the cylinder along the sloped pipe axis.
    ''' </summary>
    Function AddPipe3D(ByVal PipObj As NetPipe, ByVal DrwMod As Draw3dMode) As ObjectId

        Dim ObjRes As ObjectId : ObjRes = Nothing
        Dim EntApp As Entity = Nothing
        If PipObj.TypNam = "Cylinder" Then

            Dim CirOut As Point3d = To3D(PipObj.BegPnt, PipObj.BegInv)
            Dim CirInn As Point3d = To3D(PipObj.EndPnt, PipObj.EndInv)

            Dim CirSol As New Circle
            CirSol.Center = CirOut
            CirSol.Radius = PipObj.PipSiz
            CirSol.Normal = CirOut.GetVectorTo(CirInn)

            If DrwMod = Draw3dMode.UseSol Then

                Dim RegLst As New DBObjectCollection
                RegLst.Add(CirSol)

                ' The region is built from the circle alone, so the first item in the collection
                ' is the pipe's cross-section. It is extruded with no taper.
                Using DbColOpa As DBObjectCollection = Region.CreateFromCurves(RegLst)

                    Dim ExtSol As New Solid3d
                    ExtSol.Extrude(CType(DbColOpa(0), Region), Distance(CirOut, CirInn, True), 0.0)
                    ActSpc.AppendEntity(ExtSol)
                    ActTrn.AddNewlyCreatedDBObject(ExtSol, True)
                    EntApp = ExtSol

                End Using
                ' The circle was never added to the database and served only to make the region,
                ' so it is disposed here.
                CirSol.Dispose()

            ElseIf DrwMod = Draw3dMode.UseThk Then

                ' Thickness extrudes the circle along its own normal, so no solid is needed in
                ' this mode.
                CirSol.Thickness = Distance(CirOut, CirInn, True)
                ActSpc.AppendEntity(CirSol)
                ActTrn.AddNewlyCreatedDBObject(CirSol, True)

                ' Lifts the circle along world Z by PipSiz minus PipThk; for example, a size of
                ' 0.5 and a thickness of 0.1 raise it by 0.4.
                Dim MovVct As New Vector3d(0.0, 0.0, PipObj.PipSiz - PipObj.PipThk)
                CirSol.TransformBy(Matrix3d.Displacement(MovVct))
                EntApp = CirSol

            End If

            RegAppAdd(ActDbs, PipThrSig)

            ' Index 2 holds the 2D pipe's handle, which ties this solid or circle back to its
            ' multiline for Remove3D.
            Dim SigVty As New ResultBuffer
            SigVty.Add(New TypedValue(1001, PipThrSig))
            SigVty.Add(New TypedValue(1000, Pip3Ds))
            SigVty.Add(New TypedValue(1005, PipObj.PipOid.Handle))
            EntApp.XData = SigVty

        End If

        If EntApp Is Nothing Then Return ObjRes
        Return EntApp.ObjectId

    End Function

    ''' <summary>
    ''' Rebuilds a NetPipe from a multiline created by AddPipe2D. If the kind code is not PP2, the
    ''' NetPipe comes back with its fields unset. Vertices 0 and 1 are the begin and end points.
    ''' </summary>
    Function GetPipeInfo(ByVal MleObj As Mline) As NetPipe

        Dim TmpPip As New NetPipe

        Dim AryBuf As Array = MleObj.GetXDataForApplication("DSMW_UPDATE").AsArray()
        Select Case CStr(CType(AryBuf(1), TypedValue).Value)

            Case Pip2Ds

                TmpPip.PipOid = MleObj.ObjectId

                TmpPip.BegPnt = To2D(MleObj.VertexAt(0))
                TmpPip.EndPnt = To2D(MleObj.VertexAt(1))

                ' Handles stored as xdata text are turned back into object ids. These must point
                ' to block references, because the cast below requires it.
                TmpPip.BegOid = ObjMix2Oid(CType(AryBuf(2), TypedValue).Value.ToString)
                TmpPip.EndOid = ObjMix2Oid(CType(AryBuf(3), TypedValue).Value.ToString)


                ' The structure names are taken from each end block's NAME attribute, not from the
                ' pipe's own xdata.
                Dim StrEntOut As BlockReference = CType(TmpPip.BegOid.GetObject(OpenMode.ForRead), BlockReference)
                Dim DicAttOut As Dictionary(Of String, String) = GetAttributes(StrEntOut)
                If DicAttOut.ContainsKey("NAME") Then
                    TmpPip.BegStr = DicAttOut.Item("NAME")
                End If

                Dim StrEntInn As BlockReference = CType(TmpPip.EndOid.GetObject(OpenMode.ForRead), BlockReference)
                Dim DicAttInn As Dictionary(Of String, String) = GetAttributes(StrEntInn)
                If DicAttInn.ContainsKey("NAME") Then
                    TmpPip.EndStr = DicAttInn.Item("NAME")
                End If

                Dim DicExt As Dictionary(Of String, String) = MleObj.GetExtended("DSMW_XDATA")
                If DicExt.ContainsKey("NAME") Then TmpPip.PipNam = DicExt.Item("NAME")
                If DicExt.ContainsKey("DESC") Then TmpPip.PipDes = DicExt.Item("DESC")
                If DicExt.ContainsKey("BEGINV") Then TmpPip.BegInv = CDbl(DicExt.Item("BEGINV"))
                If DicExt.ContainsKey("ENDINV") Then TmpPip.EndInv = CDbl(DicExt.Item("ENDINV"))
                If DicExt.ContainsKey("PIPMAT") Then TmpPip.PipMat = DicExt.Item("PIPMAT")
                If DicExt.ContainsKey("PIPTHK") Then TmpPip.PipThk = CDbl(DicExt.Item("PIPTHK"))
                If DicExt.ContainsKey("TYPNAM") Then TmpPip.TypNam = DicExt.Item("TYPNAM")
                ' PipSiz is recovered from the multiline scale, which AddPipe2D set from it, but
                ' only for the Cylinder type.
                If TmpPip.TypNam = "Cylinder" Then TmpPip.PipSiz = MleObj.Scale

        End Select

        Return TmpPip

    End Function

    ''' <summary>
    ''' Prompts for multilines filtered by type and application, then keeps only those whose kind is
    ''' PP2.
    ''' </summary>
    Function SelectPipes(ByVal CurEdt As Editor) As List(Of ObjectId)

        Dim LstRes As New List(Of ObjectId)

        Dim SelFil As SelectionFilter
        Dim LstFld As New List(Of TypedValue)
        ' Only the multilines that AddPipe2D tags under DSMW_UPDATE can be picked.
        LstFld.Add(New TypedValue(DxfCode.Start, "MLINE"))
        LstFld.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        SelFil = New SelectionFilter(LstFld.ToArray)

        Dim selRes As PromptSelectionResult = ActEdt.GetSelection(SelFil)

        If selRes.Status = PromptStatus.OK Then

            ' GetObject needs an open transaction. This one only reads and is committed once the
            ' loop ends.
            Using TrnPp3 As Transaction = ActDbs.TransactionManager.StartTransaction()

                For Each ObjRes As ObjectId In selRes.Value.GetObjectIds

                    Dim EntPrf As Entity = CType(ObjRes.GetObject(OpenMode.ForRead), Entity)
                    ' The PP2 tag tells the 2D pipes apart from other tagged multilines.
                    If CStr(EntPrf.GetXDataForApplication("DSMW_UPDATE").AsArray()(1).Value) = Pip2Ds Then LstRes.Add(ObjRes)

                Next

                TrnPp3.Commit()

            End Using

        End If

        Return LstRes

    End Function

#End Region

#Region "    Network Structures"

    ''' <summary>
    ''' Draws a structure as an insert of the "StructRound" block, defining the block from spec
    ''' strings the first time. The insert is scaled by StrDia and rotated by StrAng, and its NAME
    ''' attribute is the structure name.
    ''' </summary>
    Function AddStructure2D(ByVal StrObj As NetStructure) As BlockReference

        Dim StrBlk As String = "StructRound"

        Dim BlkRec As BlockTableRecord = Nothing
        If Not (BlockList(ActDbs).Contains(StrBlk)) Then

            Dim BlkOid As ObjectId = BlockAdd(ActDbs, StrBlk)
            BlkRec = CType(BlkOid.GetObject(OpenMode.ForWrite), BlockTableRecord)

            Dim LstStr As New List(Of String)
            LstStr.Add("WO,CI,1.0,10.0")
            LstStr.Add("LC,0,0.0,0.0,0.50")
            LstStr.Add("LC,0,0.0,0.0,1.00")
            LstStr.Add("TA,0,2.0,-0.5,NAME,1.0,BL")
            BlkRec.AddStrings(LstStr)

        Else

            BlkRec = BlockRecByName(ActDbs, StrBlk)

        End If

        Dim CurSpc As BlockTableRecord = ModelSpace(ActDbs, OpenMode.ForWrite)
        Dim DicAtr As New Dictionary(Of String, String)
        DicAtr.Add("NAME", StrObj.StrNam)
        ' GetStructInfo reads the X scale back as StrDia, so the diameter is not kept in the
        ' xdata.
        Dim BlkRef As BlockReference = CurSpc.AddInsert(BlkRec, To3D(StrObj.RimLoc), StrObj.StrDia, StrObj.StrAng, DicAtr)

        RegAppAdd(ActDbs, "DSMW_UPDATE")

        ' Structures carry only the PS2 kind code and no handles.
        Dim GxdBuf As New ResultBuffer
        GxdBuf.Add(New TypedValue(1001, "DSMW_UPDATE"))
        GxdBuf.Add(New TypedValue(1000, Str2Ds))
        BlkRef.XData = GxdBuf

        Dim DicExt As New Dictionary(Of String, String)
        DicExt.Add("NAME", StrObj.StrNam)
        DicExt.Add("DESC", StrObj.StrDes)
        DicExt.Add("INVINN", StrObj.InvInn)
        DicExt.Add("INVOUT", StrObj.InvOut)
        DicExt.Add("STRMAT", StrObj.StrMat)
        DicExt.Add("STRTHK", StrObj.StrThk)
        DicExt.Add("RIMELV", StrObj.RimElv)
        DicExt.Add("SMPELV", StrObj.SmpElv)
        DicExt.Add("TYPNAM", StrObj.TypNam)
        BlkRef.SetExtended(DicExt, "DSMW_XDATA")

        Return BlkRef

    End Function

    ''' <summary>
    ''' Builds a vertical 3D structure for the "Cylinder" type, spanning from the sump elevation to
    ''' the rim elevation. Its radius is half of StrDia. If no entity is made, the function ends
    ''' without a Return and yields the default null ObjectId.
    ''' </summary>
    Function AddStructure3D(ByVal StrObj As NetStructure, ByVal DrwMod As Draw3dMode) As ObjectId

        Dim ObjRes As ObjectId : ObjRes = Nothing
        Dim RimPnt As New Point3d(StrObj.RimLoc.X, StrObj.RimLoc.Y, StrObj.RimElv)
        Dim SmpPnt As New Point3d(StrObj.RimLoc.X, StrObj.RimLoc.Y, StrObj.SmpElv)

        Dim EntApp As Entity = Nothing
        If StrObj.TypNam = "Cylinder" Then

            If DrwMod = Draw3dMode.UseSol Then

                Dim SolCon As New Solid3d
                ' A frustum with equal base, top and major radii is a plain cylinder, and its
                ' height is the absolute rim-to-sump drop.
                SolCon.CreateFrustum(Math.Abs(RimPnt.Z - SmpPnt.Z), StrObj.StrDia * 0.5, StrObj.StrDia * 0.5, StrObj.StrDia * 0.5)
                ' The frustum is created centred on the origin, so it is moved to the midpoint
                ' elevation. For example, a rim of 100 and a sump of 96 give a height of 4 and a
                ' centre at 98, so the solid spans 96 to 100.
                Dim MovVct As New Vector3d(RimPnt.X, RimPnt.Y, StrObj.RimElv - ((StrObj.RimElv - StrObj.SmpElv) * 0.5))
                SolCon.TransformBy(Matrix3d.Displacement(MovVct))
                ActSpc.AppendEntity(SolCon)
                ActTrn.AddNewlyCreatedDBObject(SolCon, True)
                EntApp = SolCon

            ElseIf DrwMod = Draw3dMode.UseThk Then

                Dim CirCon As Circle = AddCircle(ActSpc, RimPnt, StrObj.StrDia * 0.5)
                ' The thickness is negative so that the circle at the rim extends down to the
                ' sump; with the same numbers it is -4.
                CirCon.Thickness = -(RimPnt.Z - SmpPnt.Z)
                EntApp = CirCon

            End If


        End If

        If EntApp IsNot Nothing Then

            RegAppAdd(ActDbs, PipThrSig)

            Dim SigVty As New ResultBuffer
            SigVty.Add(New TypedValue(1001, PipThrSig))
            SigVty.Add(New TypedValue(1000, Str3Ds))
            SigVty.Add(New TypedValue(1005, StrObj.StrOid.Handle))
            EntApp.XData = SigVty

            Return EntApp.ObjectId

        End If

    End Function

    ''' <summary>
    ''' Rebuilds a NetStructure from an insert. Position, rotation (converted from radians to
    ''' degrees) and size come from the block reference itself. The other fields come from the
    ''' extended dictionary.
    ''' </summary>
    Function GetStructInfo(ByVal BlkRef As BlockReference) As NetStructure

        Dim StrObj As New NetStructure

        StrObj.StrOid = BlkRef.ObjectId
        StrObj.StrAng = ToDegrees(BlkRef.Rotation)
        StrObj.RimLoc = To2D(BlkRef.Position)
        ' This is a starting value only; a RIMELV entry in the dictionary overwrites it below.
        StrObj.RimElv = BlkRef.Position.Z

        Dim DicExt As Dictionary(Of String, String) = BlkRef.GetExtended("DSMW_XDATA")
        If DicExt.ContainsKey("NAME") Then StrObj.StrNam = DicExt.Item("NAME")
        If DicExt.ContainsKey("DESC") Then StrObj.StrDes = DicExt.Item("DESC")
        If DicExt.ContainsKey("INVINN") Then StrObj.InvInn = CDbl(DicExt.Item("INVINN"))
        If DicExt.ContainsKey("INVOUT") Then StrObj.InvOut = CDbl(DicExt.Item("INVOUT"))
        If DicExt.ContainsKey("STRMAT") Then StrObj.StrMat = DicExt.Item("STRMAT")
        If DicExt.ContainsKey("STRTHK") Then StrObj.StrThk = CDbl(DicExt.Item("STRTHK"))
        If DicExt.ContainsKey("RIMELV") Then StrObj.RimElv = CDbl(DicExt.Item("RIMELV"))
        If DicExt.ContainsKey("SMPELV") Then StrObj.SmpElv = CDbl(DicExt.Item("SMPELV"))
        If DicExt.ContainsKey("TYPNAM") Then StrObj.TypNam = DicExt.Item("TYPNAM")

        ' Size is read from the scale factors: X gives the diameter for Cylinder, and X and Y give
        ' the length and width for Rectangle.
        If StrObj.TypNam = "Cylinder" Then
            StrObj.StrDia = BlkRef.ScaleFactors.X
        ElseIf StrObj.TypNam = "Rectangle" Then
            StrObj.StrLen = BlkRef.ScaleFactors.X
            StrObj.StrWid = BlkRef.ScaleFactors.Y
        End If

        Return StrObj

    End Function

    Function SelectStructures(ByVal CurEdt As Editor) As List(Of ObjectId)

        Dim LstRes As New List(Of ObjectId)

        Dim LstFld As New List(Of TypedValue)
        LstFld.Add(New TypedValue(DxfCode.Start, "INSERT"))
        LstFld.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, "DSMW_UPDATE"))
        ' Prompts the user, accepting only inserts that carry DSMW_UPDATE xdata.
        Dim selRes As PromptSelectionResult = CurEdt.GetSelection(New SelectionFilter(LstFld.ToArray))

        If selRes.Status = PromptStatus.OK Then

            Using TrnPs2 As Transaction = ActDbs.TransactionManager.StartTransaction()

                ' Only the inserts that AddStructure2D tags PS2 are structures; ids keep the picked order.
                For Each ObjRes As ObjectId In selRes.Value.GetObjectIds
                    Dim EntStr As Entity = CType(ObjRes.GetObject(OpenMode.ForRead), Entity)
                    If CStr(EntStr.GetXDataForApplication("DSMW_UPDATE").AsArray()(1).Value) = Str2Ds Then LstRes.Add(ObjRes)
                Next

                TrnPs2.Commit()

            End Using

        End If

        Return LstRes

    End Function

#End Region

#Region "    Remove 3D Entities"

    ''' <summary>
    ''' Erases every 3D solid or circle tagged by AddPipe3D or AddStructure3D whose stored source
    ''' handle resolves to an id in RefLst. The same method therefore covers pipes and structures.
    ''' It starts no transaction, so the caller's must be active.
    ''' </summary>
    Sub Remove3D(ByVal RefLst As List(Of ObjectId))

        Dim selFil As SelectionFilter
        Dim LstFld As New List(Of TypedValue)
        LstFld.Add(New TypedValue(DxfCode.Start, "3DSOLID,CIRCLE"))
        LstFld.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, PipThrSig))
        selFil = New SelectionFilter(LstFld.ToArray)

        ' SelectAll searches the whole drawing without prompting.
        Dim selRes As PromptSelectionResult = ActEdt.SelectAll(selFil)
        If selRes.Status = PromptStatus.OK Then

            For Each ObjRes As ObjectId In selRes.Value.GetObjectIds

                Dim SolCon As Entity = CType(ObjRes.GetObject(OpenMode.ForRead), Entity)
                Dim DtaXtn As Array = SolCon.GetXDataForApplication(PipThrSig).AsArray
                If 0 < DtaXtn.Length Then

                    ' Index 2 is the source handle written by the 3D builders.
                    Dim TmpObj As Object = DtaXtn(2).Value
                    Dim TmpBid As ObjectId = ObjMix2Oid(TmpObj)
                    If RefLst.Contains(TmpBid) Then

                        ' The entity was opened for read, so it has to be upgraded before Erase.
                        SolCon.UpgradeOpen()
                        SolCon.Erase()

                    End If

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Returns a new empty list whatever editor is passed.
    ''' </summary>
    Function SelectParts(ByVal CurEdt As Editor) As List(Of ObjectId)

        Dim LstRes As New List(Of ObjectId)
        Return LstRes

    End Function

#End Region

End Module
