' Converts coordinates between two named coordinate systems using Proj4CSharp projections and
' scales elevations by a separate factor. The constructor looks up both projection strings and
' builds the projections, the unit scale and the elevation scale, and it sets these only when both
' strings pass the validity check. Every transform method relies on SrcCRS and TarCRS. They
' convert degrees to radians before Proj4's Transform and back afterwards, pass zeros as Z, and
' scale the real elevation themselves. Dispose releases the projection references.
Imports Autodesk
Imports Bricscad
Imports Bricscad.ApplicationServices

Imports Teigha

Public Class ProjectX

  Implements IDisposable

  Private _TruPrj As Boolean = True
  ''' <summary>
  ''' The _Disposed flag makes repeat calls harmless. Only the managed projection references are
  ''' released.
  ''' </summary>
  Protected Overridable Sub Dispose(Disposing As Boolean)
    If Not _Disposed Then
      If Disposing Then
        ' Free other state (managed objects).
        SrcCRS = Nothing
        TarCRS = Nothing
      End If
      ' Free your own state (unmanaged objects).
      ' Set large fields to null.
    End If
    _Disposed = True
  End Sub

  Sub New(SrcNam As String, TarNam As String)
    ' Initialize runs before any projection lookup by name.
    Project.Initialize()

    Dim SrcPrj As String = Project.GetPrjString(SrcNam)
    Dim TarPrj As String = Project.GetPrjString(TarNam)

    If SupExtStrings.IsValid(SrcPrj) AndAlso SupExtStrings.IsValid(TarPrj) Then
      SrcDet = Project.SystemDetails(SrcNam)
      TarDet = Project.SystemDetails(TarNam)

      SrcCRS = Proj4CSharp.Proj4CSharp.ProjectionFactory(SrcPrj)
      TarCRS = Proj4CSharp.Proj4CSharp.ProjectionFactory(TarPrj)

      ' AvgScl converts between the two systems' units and is later handed to SetPoints when
      ' entity geometry is rewritten.
      AvgScl = SupGenUnits.UnitScale(SrcDet.UniVal, TarDet.UniVal)

      ElvScl = Project.ElevationScale(SrcNam, TarNam)

      _TruPrj = True
    End If

  End Sub

  Public Function ToLatLon(WldPnt As Geometry.Point3d) As Geometry.Point3d
    Dim RetVal As Geometry.Point3d = WldPnt
    ' When both systems share an authority code, the point is returned unchanged. Otherwise X and
    ' Y go into Transform as they are, so the source is treated as projected, and the output is
    ' always converted to degrees.
    If Not SrcDet.AutCod.Equals(TarDet.AutCod) Then
      Dim pX, pY, pZ As Double()
      pX = {WldPnt.X}
      pY = {WldPnt.Y}
      pZ = {0}

      SrcCRS.Transform(TarCRS, 1, 1, pX, pY, pZ)

      pX(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
      pY(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
      ' Elevation is only scaled, never projected: with ElvScl 0.5, a Z of 100 becomes 50.
      pZ(0) = WldPnt.Z * ElvScl

      RetVal = New Geometry.Point3d(pX(0), pY(0), pZ(0))
    End If
    Return RetVal
  End Function

  Public Function ToLatLon(WldPts As List(Of Geometry.Point3d)) As List(Of Geometry.Point3d)
    Dim RetVal As New List(Of Geometry.Point3d)
    If Not SrcDet.AutCod.Equals(TarDet.AutCod) Then
      Dim pX(WldPts.Count - 1), pY(WldPts.Count - 1), pZ(WldPts.Count - 1) As Double
      For i As Integer = 0 To WldPts.Count - 1
        pX(i) = WldPts(i).X
        pY(i) = WldPts(i).Y
      Next

      SrcCRS.Transform(TarCRS, WldPts.Count, 1, pX, pY, pZ)

      For i As Integer = 0 To WldPts.Count - 1
        pX(i) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
        pY(i) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
        pZ(i) = WldPts(i).Z * ElvScl

        RetVal.Add(New Geometry.Point3d(pX(i), pY(i), pZ(i)))
      Next
    Else
      ' When the codes match, a new list with the same points is returned, so the caller's list is
      ' never handed back.
      RetVal = New List(Of Geometry.Point3d)(WldPts.ToArray)
    End If
    Return RetVal
  End Function

  ''' <summary>
  ''' Transforms the list in place as one batch. Lat/long sources are converted from degrees to
  ''' radians first and lat/long targets back to degrees, while Z is multiplied by ElvScl. An empty
  ''' list leads to zero-length arrays and a count of zero.
  ''' </summary>
  Public Sub TransformList(ByRef PntLst As List(Of Geometry.Point3d))

    Dim pX(PntLst.Count - 1), pY(PntLst.Count - 1), pZ(PntLst.Count - 1) As Double
    For i As Integer = 0 To PntLst.Count - 1
      pX(i) = IIf(SrcCRS.IsLatLong, PntLst(i).X * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, PntLst(i).X)
      pY(i) = IIf(SrcCRS.IsLatLong, PntLst(i).Y * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, PntLst(i).Y)
    Next
    SrcCRS.Transform(TarCRS, PntLst.Count, 1, pX, pY, pZ)
    If TarCRS.IsLatLong Then
      For i As Integer = 0 To PntLst.Count - 1
        pX(i) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
        pY(i) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
      Next
    End If
    For i As Integer = 0 To PntLst.Count - 1
      PntLst(i) = New Geometry.Point3d(pX(i), pY(i), PntLst(i).Z * ElvScl)
    Next

  End Sub

  ''' <summary>
  ''' Only the minimum and maximum corners are projected, and the box is rebuilt from those two
  ''' transformed points. Invalid extents are left untouched.
  ''' </summary>
  Public Sub TransformExtents(ByRef PrjExt As DatabaseServices.Extents3d)
    If SupExtExtents3d.IsValid(PrjExt) Then
      Dim PtsLst As New List(Of Geometry.Point3d)
      PtsLst.Add(PrjExt.MinPoint)
      PtsLst.Add(PrjExt.MaxPoint)
      TransformList(PtsLst)

      PrjExt = New DatabaseServices.Extents3d
      PrjExt.AddPoint(PtsLst(0))
      PrjExt.AddPoint(PtsLst(1))
    End If
  End Sub

  ''' <summary>
  ''' Opens each entity for write, including those on locked layers, so it needs an active
  ''' transaction. Entities with no points are skipped, and only ids whose SetPoints call succeeds
  ''' are returned.
  ''' </summary>
  Public Function TransformObjects(OidLst As List(Of DatabaseServices.ObjectId)) As List(Of DatabaseServices.ObjectId)
    Dim RetVal As New List(Of DatabaseServices.ObjectId)
    For Each TarOid As DatabaseServices.ObjectId In OidLst
      Using PrjEnt As DatabaseServices.Entity = TarOid.GetObject(DatabaseServices.OpenMode.ForWrite, False, True)
        Dim OrgPts As List(Of Geometry.Point3d) = SupExtObjectId.GetPoints(PrjEnt.ObjectId)
        If OrgPts.Count > 0 Then
          TransformList(OrgPts)
          If SupExtObjectId.SetPoints(PrjEnt.ObjectId, OrgPts, AvgScl) Then
            RetVal.Add(TarOid)
          End If
        End If
      End Using
    Next
    Return RetVal
  End Function

  Public Sub TransformPoint(ByRef TrnPnt As Geometry.Point3d)
    Dim PntLst As New List(Of Geometry.Point3d)
    PntLst.Add(TrnPnt)
    TransformList(PntLst)
    TrnPnt = PntLst(0)
  End Sub

  ''' <summary>
  ''' Follows the same degree and radian handling as TransformList for one coordinate pair. The
  ''' elevation is scaled by ElvScl rather than projected.
  ''' </summary>
  Public Sub TransformXYZ(ByRef HorVal As Double, ByRef VerVal As Double, ByRef ElvVal As Double)

    Dim pX, pY, pZ As Double()
    pX = {HorVal}
    pY = {VerVal}
    pZ = {0}

    pX(0) = IIf(SrcCRS.IsLatLong, pX(0) * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, pX(0))
    pY(0) = IIf(SrcCRS.IsLatLong, pY(0) * Proj4CSharp.Proj4CSharp.DEG_TO_RAD, pY(0))

    SrcCRS.Transform(TarCRS, 1, 1, pX, pY, pZ)
    If TarCRS.IsLatLong Then pX(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG : pY(0) *= Proj4CSharp.Proj4CSharp.RAD_TO_DEG
    HorVal = pX(0)
    VerVal = pY(0)
    ElvVal *= ElvScl

  End Sub

  ''' <summary>
  ''' Returns 1.0 unless the constructor found both projection strings.
  ''' </summary>
  Public Function UnitScale() As Double
    Return AvgScl
  End Function


  Private _Disposed As Boolean = False
  Private SrcDet, TarDet As Project.PrjDatRec
  Private SrcCRS, TarCRS As Proj4CSharp.IProjection
  ''' <summary>
  ''' Both scales start at 1.0, so they leave values unchanged when the constructor does not set
  ''' them.
  ''' </summary>
  Private ElvScl As Double = 1.0
  Private AvgScl As Double = 1.0

  Public Sub Dispose() Implements System.IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(Disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class
