' Manages parcels kept as named groups in the active drawing's group dictionary, each stored under
' the key "DSPS_" plus the parcel name, so every public function takes the bare name and adds the
' prefix itself. Functions create, rename, delete and list these groups and edit their members,
' while GetData builds a ParcelInfo from a group's boundary polyline and its block. Key/value data
' rides on the group as XData: SetExtended writes it, GetExtended reads it back, and GetData can
' call GetExtended. Most functions use the database's top transaction, so the caller must already
' have one open; CollectLabels opens and commits its own.
Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Bricscad
Imports Bricscad.EditorInput

Public Module Parcels

#Region "ParcelInfo Variables Structure"

  ''' <summary>
  ''' Result of GetData; a default instance, with ValPar False, means no boundary polyline could be
  ''' found or assembled for the parcel.
  ''' </summary>
  Public Structure ParcelInfo
    'Variables Assigned
    Public AreVal As Double  'Area Value
    Public CenPnt As Point3d 'Central Point
    Public ClkWis As Boolean 'Clockwise
    Public DesVal As String  'Description Value
    Public ObjOid As ObjectId 'Object ID
    Public ObjCnt As Integer  'Object Count
    Public ParNam As String  'Group Name minus Preface
    Public PerVal As Double  'Perimeter Value
    Public PlnObj As Polyline 'Parcel Object Polyline
    Public SitNam As String  'Site Name (for MW Data)
    Public ExtDat As Dictionary(Of String, String) 'Extended Data Dictionary
    Public ValPar As Boolean 'Valid Parcel

  End Structure

#End Region

#Region "Parcels Variables Constants"

  ''' <summary>
  ''' Its five characters are cut off by Substring(5) in List, so the constant's length and that
  ''' call must stay in step.
  ''' </summary>
  Const ParPre As String = "DSPS_"         'Parcel Group Preface
  ''' <summary>
  ''' Registered by SetExtended before any XData is written, since XData may only be attached under
  ''' a registered application name.
  ''' </summary>
  Const DatAid As String = "DSPS_EXTDATA"  'Registered Application ID

#End Region

#Region "Parcels Functions"

  ''' <summary>
  ''' Returns True only when a new group was created; an existing name leaves the dictionary
  ''' untouched and returns False.
  ''' </summary>
  Public Function AddByName(ByVal ParNam As String, _
                            Optional ParDes As String = "") As Boolean

    Dim ParDic As DBDictionary
    AddByName = False  'initialize

    Dim ParFul As String = ParPre & ParNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ParTra.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForWrite)
    If Not ParDic.Contains(ParFul) Then 'does not exist
      ' The new group is selectable and carries ParDes as its description; it is put in the
      ' dictionary first and then registered with the transaction so it is committed along with
      ' it.
      Using ParGrp As New Group(ParDes, True)
        ParDic.SetAt(ParFul, ParGrp)
        ParTra.AddNewlyCreatedDBObject(ParGrp, True)
        AddByName = True
      End Using
    End If

  End Function  '.AddByname

  ''' <summary>
  ''' Only block inserts carrying DSMW_UPDATE XData are selected, and of those only blocks holding
  ''' both TOPLINE and BOTLINE attributes become labels.
  ''' </summary>
  Public Function CollectLabels() As List(Of PntLabType)
    'collects boundary labels (top line & bot line) to PntLab list
    'only data poured from MW, requires ATLAS block insert by MapWorks
    CollectLabels = New List(Of PntLabType)
    EchoString(ActEdt, "DS> Collecting Boundary Labels ... ", False)
    DoEvents()
    Dim TypVal As New List(Of TypedValue) From {
     New TypedValue(CInt(DxfCode.Start), "INSERT"),
     New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), "DSMW_UPDATE")}
    Dim SelFlt As New SelectionFilter(TypVal.ToArray)
    Dim PmtSsh As PromptSelectionResult = ActEdt.SelectAll(New SelectionFilter(TypVal.ToArray))   'Object Selection
    ' SelectAll leaves Value as Nothing when nothing matches, so an empty drawing returns an empty
    ' list but still echoes both messages.
    If PmtSsh.Value IsNot Nothing Then 'empty selection
      Using ActTrn As Transaction = ActDbs.TransactionManager.StartTransaction
        For Each SedOid As ObjectId In PmtSsh.Value.GetObjectIds
          Dim SedBlk As BlockReference = SedOid.GetObject(OpenMode.ForRead)
          Dim AttLst As Dictionary(Of String, String) = GetAttributes(SedBlk)
          If AttLst.ContainsKey("TOPLINE") AndAlso AttLst.ContainsKey("BOTLINE") Then
            Dim InsLoc As Point3d = SedBlk.Position
            Dim TxtStr As String = "???"
            ' For a dynamic block with Angle and Distance properties, the label moves to the
            ' midpoint of that segment: with Distance 100 it sits 50 units from Position along the
            ' azimuth converted from the math angle. Other blocks keep their insertion point.
            If SedBlk.IsDynamicBlock Then
              Dim ProDic As Dictionary(Of String, String) = GetProperties(SedBlk)

              If ProDic.ContainsKey("Angle") AndAlso ProDic.ContainsKey("Distance") Then
                Dim AziVal As Double = Math2Azimuth(ProDic("Angle").ToDouble)
                Dim LenVal As Double = ProDic("Distance").ToDouble()
                InsLoc = PntPolar(SedBlk.Position, AziVal, MultiplyBy(LenVal, 0.5), Double.MinValue)
              End If
            End If
            Dim TopTxt As String = AttLst("TOPLINE")
            Dim BotTxt As String = AttLst("BOTLINE")
            ' When the top line is not numeric and the bottom line is, the label reads top then
            ' bottom; in every other case, including both numeric or neither, it reads bottom then
            ' top.
            If Not IsNumeric(StripSpecial(TopTxt, "")) And IsNumeric(StripSpecial(BotTxt, "")) Then
              TxtStr = StripSpaces(TopTxt) & " " & StripSpecial(BotTxt, ".")
            Else
              TxtStr = StripSpecial(BotTxt, ".") & " " & StripSpaces(TopTxt)
            End If
            Dim NewLab As New PntLabType
            NewLab.PntLoc = InsLoc
            NewLab.LabStr = TxtStr
            CollectLabels.Add(NewLab)
          End If
        Next
        ActTrn.Commit()
      End Using 'trans
    End If
    EchoString(ActEdt, "DS> Collecting Boundary Labels ... Done.", True)
    DoEvents()
  End Function 'CollectLabels

  ''' <summary>
  ''' Expects a top transaction and a group of this name to exist. ExtDat True also loads the
  ''' parcel's XData key/value pairs.
  ''' </summary>
  Public Function GetData(ByVal ParNam As String, Optional ByVal ExtDat As Boolean = False) As ParcelInfo

    Dim ParInf As New ParcelInfo  'ParcelInfo initialize
    Dim BlkPos As New Point3d     'Block Position
    ' Double.MinValue marks "no block found", which the check BlkRot > -1 further down relies on.
    Dim BlkRot As Double = Double.MinValue 'Block Rotation

    Dim ParGrp As Group
    Dim ParLst As List(Of ObjectId)
    Dim ParDic As DBDictionary

    Dim ParFul As String = ParPre & ParNam

    Dim ParOid As ObjectId
    Dim ParPln As Polyline
    Dim ArcLst As List(Of ObjectId)

    Dim ActTrn As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ActTrn.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForRead)
    ParGrp = ActTrn.GetObject(ParDic(ParFul), OpenMode.ForRead)
    ParLst = New List(Of ObjectId)(ParGrp.GetAllEntityIds) 'get all ObjectIDs
    ParOid = ObjectId.Null 'Parcel Boundary Polyline Object ID
    ArcLst = New List(Of ObjectId)

    ParInf.ObjCnt = ParLst.Count
    ParInf.DesVal = ParGrp.Description

    ' Should a group hold several polylines or block references, the last one met wins; arcs and
    ' lines are gathered as fallback boundary pieces.
    For Each ObjOid As ObjectId In ParLst 'sort through entities in group

      Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
      Select Case True
        Case TypeOf (ObjEnt) Is Polyline
          ParOid = ObjOid 'Main Polyline
        Case TypeOf (ObjEnt) Is Arc
          ArcLst.Add(ObjOid) 'add to Arc List
        Case TypeOf (ObjEnt) Is BlockReference
          Dim BlkRef As BlockReference = ObjEnt
          BlkPos = BlkRef.Position
          BlkRot = BlkRef.Rotation
        Case TypeOf (ObjEnt) Is Line
          ArcLst.Add(ObjOid) 'add to Arc List - in case missing arc is Line
      End Select

    Next 'for each ParObj

    ParPln = Nothing 'this polyline may not have DS_CALC data
    ' A real polyline member takes priority; otherwise more than two arcs or lines are joined
    ' through ToPolyline, and with two or fewer pieces no boundary is built.
    If ParOid.IsValid Then
      ParPln = ParOid.GetObject(OpenMode.ForRead)
      ParInf.ObjOid = ParOid   'Parcel Object ID
    ElseIf ArcLst.Count > 2 Then
      ParPln = ToPolyline(ArcLst) 'assemble polyline from arcs or line
    End If

    If ParPln IsNot Nothing Then 'may not exist
      ' A block in the group sets the boundary's orientation: the start vertex is moved to the
      ' block position, and the polyline is reversed when the angle of its first segment differs
      ' from the block rotation by more than 1e-8.
      If IsValid(BlkPos) Then
        If Not FuzzEquals(ParPln.StartPoint, BlkPos, True) Then
          ParPln.SetOrigin(BlkPos)
        End If

        If BlkRot > -1 Then
          If Not FuzzEqual(AngleMath(ParPln.StartPoint, ParPln.GetPoint3dAt(1)), BlkRot, 0.00000001) Then
            ParPln.Reverse()
          End If
        End If
      End If

      ' Only these fields, plus ObjCnt and DesVal, are filled when a boundary exists, and ValPar
      ' flags that case.
      ParInf.PlnObj = ParPln 'Parcel Polyline not always there
      ParInf.AreVal = ParPln.Area
      ParInf.CenPnt = SupExtEntity.Points(ParPln, -1).Centroid(SupExtPoint3d.CentroidMethod.AlwaysInside)
      ParInf.ClkWis = ParPln.Points.Clockwise
      ' This replaces the polyline's id set earlier, so when a boundary exists ObjOid ends up
      ' holding the group's id.
      ParInf.ObjOid = ParGrp.ObjectId
      ParInf.ParNam = ParNam
      ParInf.PerVal = ParPln.Length
      ParInf.ValPar = True
      ParInf.SitNam = "" 'initialize

    End If

    If ExtDat Then
      ParInf.ExtDat = Parcels.GetExtended(ParNam)
    End If

    Return ParInf

  End Function  '.GetData

  ''' <summary>
  ''' Returns False when no group of this name exists. With DelObj True, every member entity is
  ''' erased before the group itself.
  ''' </summary>
  Public Function Delete(ByVal ParNam As String, _
                         Optional ByVal DelObj As Boolean = False) As Boolean

    Dim ParDic As DBDictionary
    Delete = False  'initialize

    Dim ParFul As String = ParPre & ParNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ParTra.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParTra.GetObject(ParDic(ParFul), OpenMode.ForWrite)

      If DelObj Then
        Dim ObjLst As List(Of ObjectId) = New List(Of ObjectId)(ParGrp.GetAllEntityIds)

        For Each ObjOid As ObjectId In ObjLst
          ' The third argument opens members even on locked layers, so they are still erased;
          ' already-erased members are not opened.
          Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForWrite, False, True)
          ObjEnt.Erase()
        Next
      End If

      ParGrp.Erase()
      Delete = True
    End If

  End Function   '.Delete

  ''' <summary>
  ''' Returns an empty string when the parcel does not exist. The lookup is wrapped in TransPush and
  ''' TransPop, and the two must stay paired.
  ''' </summary>
  Public Function DescGet(ByVal ParNam As String) As String

    Dim ParDic As DBDictionary
    DescGet = "" 'initialize

    TransPush(ActEdt)

    Dim ParFul As String = ParPre & ParNam

    ParDic = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParDic(ParFul).GetObject(OpenMode.ForWrite)
      DescGet = ParGrp.Description
    End If

    TransPop(ActEdt)

  End Function  '.DescGet

  ''' <summary>
  ''' Opens objects through ObjectId.GetObject without starting a transaction, so the caller must
  ''' have one open. Returns False when the parcel is missing.
  ''' </summary>
  Public Function DescPut(ByVal ParNam As String, _
                          ByVal NewDes As String) As Boolean

    Dim ParDic As DBDictionary
    DescPut = False 'initialize

    Dim ParFul As String = ParPre & ParNam

    ParDic = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParDic(ParFul).GetObject(OpenMode.ForWrite)
      ParGrp.Description = NewDes
      DescPut = True
    End If

  End Function  '.DescPut

  Public Function Details() As List(Of ParcelInfo)

    Details = New List(Of ParcelInfo)


  End Function

  ''' <summary>
  ''' Keys are full group names, prefix included, unlike List, which strips it. The prefix check
  ''' uppercases the name, so "dsps_A" also matches.
  ''' </summary>
  Public Function Dictionary() As Dictionary(Of String, ObjectId)

    Dictionary = New Dictionary(Of String, ObjectId)

    Dim ORdic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
    For Each ObRcrd As DictionaryEntry In ORdic
      Dim MyGrp As Group = ObRcrd.Value.GetObject(OpenMode.ForRead)
      If MyGrp.Name.ToUpper.StartsWith(ParPre) Then
        Dictionary.Add(MyGrp.Name, ObRcrd.Value)
      End If
    Next

  End Function 'Dictionary

  ''' <summary>
  ''' XData layout, as SetExtended writes it: index 0 is the application name, index 1 the record
  ''' count, then one "key¦value" string per record. Keys are compared without case, so two stored
  ''' keys differing only by case make Add throw.
  ''' </summary>
  Public Function GetExtended(ByVal ParNam As String) As Dictionary(Of String, String)

    GetExtended = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) 'initialize

    Dim ParFul As String = ParPre & ParNam

    Dim ParDic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
    If ParDic.Contains(ParFul) Then 'exists

      Dim ParGrp As Group = ParDic(ParFul).GetObject(OpenMode.ForRead)

      If ParGrp.GetXDataForApplication(DatAid) IsNot Nothing Then 'has some XData

        Dim ParDat As Array = ParGrp.GetXDataForApplication(DatAid).AsArray()
        Dim RecCnt As Integer = CType(ParDat(1), TypedValue).Value 'should be first value in XData
        Dim RecIdx As Integer

        For RecIdx = 1 To RecCnt
          Dim ParVal As String = CType(ParDat(1 + RecIdx), TypedValue).Value.ToString()
          ' Only the first two parts are kept, so a value with its own "¦" is cut at that
          ' character.
          Dim PutLst As List(Of String) = New List(Of String)(ParVal.Split("¦"c))
          GetExtended.Add(PutLst(0), PutLst(1)) 'Add to Dictionary
        Next

      End If 'has some XData

    End If 'exists

  End Function 'GetExtended

  ''' <summary>
  ''' Does nothing when the parcel is missing. Assigning XData replaces the group's existing record
  ''' for this application as a whole, so keys left out of ParDic are dropped.
  ''' </summary>
  Public Sub SetExtended(ByVal ParNam As String, _
                         ByVal ParDic As Dictionary(Of String, String), _
                         Optional ByVal FldLst As List(Of DataField) = Nothing)

    Dim ParFul As String = ParPre & ParNam

    Dim ParDic2 As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
    If ParDic2.Contains(ParFul) Then 'exists

      RegAppAdd(ActDbs, DatAid)

      Dim ParGrp As Group = ParDic2(ParFul).GetObject(OpenMode.ForWrite)

      Using ExtDat As New ResultBuffer

        ExtDat.Add(New TypedValue(CInt(DxfCode.ExtendedDataRegAppName), DatAid))
        ' The count is written first so GetExtended knows how many strings follow.
        ExtDat.Add(New TypedValue(CInt(DxfCode.ExtendedDataInteger16), ParDic.Count))

        Dim ParVal As String
        For Each PutRcd As KeyValuePair(Of String, String) In ParDic
          ParVal = PutRcd.Key & "¦" & PutRcd.Value
          ExtDat.Add(New TypedValue(CInt(DxfCode.ExtendedDataAsciiString), ParVal))
        Next

        ParGrp.XData = ExtDat

      End Using

    End If
  End Sub 'SetExtended

  ''' <summary>
  ''' ShoLit True highlights every member of the group on screen, False clears it; nothing happens
  ''' when the parcel is missing.
  ''' </summary>
  Public Sub HighLight(ByVal ParNam As String, _
                       ByVal ShoLit As Boolean)

    Dim ParDic As DBDictionary
    Dim ParFul As String = ParPre & ParNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ParTra.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParTra.GetObject(ParDic(ParFul), OpenMode.ForWrite)
      Dim ObjLst As List(Of ObjectId) = New List(Of ObjectId)(ParGrp.GetAllEntityIds) 'get all ObjectIDs

      For Each ObjOid As ObjectId In ObjLst
        Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
        If ShoLit Then
          ObjEnt.Highlight()
        Else
          ObjEnt.Unhighlight()
        End If
      Next

    End If

  End Sub   '.HighLight

  ''' <summary>
  ''' The first member's extents seed the result and each later member grows it; a missing parcel or
  ''' empty group returns a default Extents3d.
  ''' </summary>
  Public Function Extents(ByVal ParNam As String) As Extents3d

    Dim ParDic As DBDictionary
    Extents = New Extents3d ' initialize

    Dim ParFul As String = ParPre & ParNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ParTra.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParTra.GetObject(ParDic(ParFul), OpenMode.ForWrite)
      Dim ObjLst As List(Of ObjectId) = New List(Of ObjectId)(ParGrp.GetAllEntityIds) 'get all ObjectIDs

      Dim FstExt As Boolean = True
      For Each ObjOid As ObjectId In ObjLst
        Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
        If FstExt Then
          Extents = ObjEnt.GeometricExtents
          FstExt = False
        Else
          Extents.AddExtents(ObjEnt.GeometricExtents)
        End If
      Next

    End If

  End Function 'Extents

  ''' <summary>
  ''' Gives bare parcel names, e.g. group "DSPS_Lot12" gives "Lot12", sorted by SortNumericAlpha.
  ''' </summary>
  Public Function List() As List(Of String)

    List = New List(Of String)

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    Dim ORdic As DBDictionary = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForRead)
    For Each ObRcrd As DictionaryEntry In ORdic
      Dim MyGrp As Group = ParTra.GetObject(ObRcrd.Value, OpenMode.ForRead)
      If MyGrp.Name.ToUpper.StartsWith(ParPre) Then
        List.Add(MyGrp.Name.Substring(5))
      End If
    Next

    SortNumericAlpha(List)

  End Function  '.List

  ''' <summary>
  ''' Returns True whenever the parcel exists, even if the object was already a member; a member is
  ''' never appended twice.
  ''' </summary>
  Public Function ObjectAdd(ByVal ParNam As String, _
                            ByVal AddOid As ObjectId) As Boolean

    Dim ParDic As DBDictionary
    ObjectAdd = False  'initialize

    Dim ParFul As String = ParPre & ParNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ParTra.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParTra.GetObject(ParDic(ParFul), OpenMode.ForWrite)

      Dim ObjLst As List(Of ObjectId) = New List(Of ObjectId)(ParGrp.GetAllEntityIds) 'get all ObjectIDs

      If Not ObjLst.Contains(AddOid) Then
        Dim AddCol As New ObjectIdCollection
        AddCol.Add(AddOid)
        ParGrp.Append(AddCol)
      End If

      ObjectAdd = True
    End If

  End Function  '.ObjectAdd

  ''' <summary>
  ''' Each member shows as its block name when it is a block reference and as its type name, such as
  ''' "Polyline", otherwise, in the order the group returns them.
  ''' </summary>
  Public Function ObjectList(ByVal ParNam As String) As List(Of String)

    Dim ParDic As DBDictionary

    ObjectList = New List(Of String)

    Dim ParFul As String = ParPre & ParNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ParTra.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParTra.GetObject(ParDic(ParFul), OpenMode.ForWrite)
      Dim ObjLst As List(Of ObjectId) = New List(Of ObjectId)(ParGrp.GetAllEntityIds) 'get all ObjectIDs
      Dim ObjTyp As String

      For Each ObjOid As ObjectId In ObjLst
        Dim ObjEnt As Entity = ObjOid.GetObject(OpenMode.ForRead)
        ObjTyp = ObjEnt.GetType.Name
        Select Case ObjTyp
          Case "BlockReference"
            Dim SedBlk As BlockReference = ObjEnt
            ObjectList.Add(SedBlk.Name)
          Case Else
            ObjectList.Add(ObjTyp)
        End Select
      Next

    End If

  End Function  '.ObjectList

  ''' <summary>
  ''' Returns True whenever the parcel exists, whether or not the object was a member.
  ''' </summary>
  Public Function ObjectRemove(ByVal ParNam As String, _
                               ByVal RemOid As ObjectId) As Boolean

    Dim ParDic As DBDictionary
    ObjectRemove = False  'initialize

    Dim ParFul As String = ParPre & ParNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ParTra.GetObject(ActDbs.GroupDictionaryId, OpenMode.ForWrite)
    If ParDic.Contains(ParFul) Then 'exists
      Dim ParGrp As Group = ParTra.GetObject(ParDic(ParFul), OpenMode.ForWrite)

      Dim ObjLst As List(Of ObjectId) = New List(Of ObjectId)(ParGrp.GetAllEntityIds) 'get all ObjectIDs

      If ObjLst.Contains(RemOid) Then
        Dim RemCol As New ObjectIdCollection
        RemCol.Add(RemOid)
        ParGrp.Remove(RemCol)
      End If

      ObjectRemove = True
    End If

  End Function  '.ObjectRemove

  ''' <summary>
  ''' Fails when the old name is missing or the new name is already taken, so an existing parcel is
  ''' never overwritten. The prefix is added to the new name, so callers pass bare names.
  ''' </summary>
  Public Function Rename(ByVal OldNam As String, _
                         ByVal NewNam As String) As Boolean

    Dim ParDic As DBDictionary
    Rename = False  'initialize

    Dim OldFul As String = ParPre & OldNam
    Dim NewFul As String = ParPre & NewNam

    Dim ParTra As Transaction = ActDbs.TransactionManager.TopTransaction

    ParDic = ActDbs.GroupDictionaryId.GetObject(OpenMode.ForWrite)
    If ParDic.Contains(OldFul) AndAlso Not ParDic.Contains(NewFul) Then 'exists and can not overwrite
      Dim ParGrp As Group = ParTra.GetObject(ParDic(OldFul), OpenMode.ForWrite)
      ParGrp.Name = NewFul
      Rename = True
    End If

  End Function  '.Rename

#End Region

End Module 'Parcels
