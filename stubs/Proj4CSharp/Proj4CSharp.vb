' Stand-in for the outside library Proj4CSharp (coordinate transforms between systems given as
' PROJ.4 definition strings), which no registry serves. Only the members the plug-in calls:
' Proj4CSharp.ProjectionFactory, DEG_TO_RAD, RAD_TO_DEG and IProjection (IsLatLong, Transform).
' The real work is handed to the ProjNET package; ProjDefinition.vb turns a PROJ.4 string (or a
' WKT text) into a ProjNET coordinate system.
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace Global.Proj4CSharp

    ''' <summary>A coordinate system as the callers see it.</summary>
    Public Interface IProjection
        ''' <summary>True for a geographic system (longitude/latitude, in radians for Transform).</summary>
        ReadOnly Property IsLatLong As Boolean
        ''' <summary>
        ''' Transforms PointCount points from this system to Target, in place. Geographic values go in
        ''' and come out in radians, projected ones in the system's own units. PointOffset is the
        ''' step between points in the arrays (1 = consecutive). Z is the height; it changes only
        ''' when a datum shift applies.
        ''' </summary>
        Sub Transform(Target As IProjection, PointCount As Integer, PointOffset As Integer, X As Double(), Y As Double(), Z As Double())
    End Interface

    Public Class Proj4CSharp

        Public Const DEG_TO_RAD As Double = Math.PI / 180.0
        Public Const RAD_TO_DEG As Double = 180.0 / Math.PI

        ''' <summary>Makes a projection from a PROJ.4 definition ("+proj=utm +zone=15 ...") or a WKT text.</summary>
        Public Shared Function ProjectionFactory(Definition As String) As IProjection
            Return New Projection(ProjDefinition.ToCoordinateSystem(Definition))
        End Function

    End Class

    ''' <summary>An IProjection holding a ProjNET coordinate system.</summary>
    Friend Class Projection
        Implements IProjection

        Friend ReadOnly CrdSys As CoordinateSystem
        Private LstTar As IProjection
        Private LstTrn, LstGeo As MathTransform

        Friend Sub New(CrdSys As CoordinateSystem)
            Me.CrdSys = CrdSys
        End Sub

        Public ReadOnly Property IsLatLong As Boolean Implements IProjection.IsLatLong
            Get
                Return TypeOf CrdSys Is GeographicCoordinateSystem
            End Get
        End Property

        Public Sub Transform(Target As IProjection, PointCount As Integer, PointOffset As Integer, X As Double(), Y As Double(), Z As Double()) Implements IProjection.Transform
            Dim TarSys As CoordinateSystem = DirectCast(Target, Projection).CrdSys
            ' The transforms to the last target are kept, as callers such as a file transform call
            ' once per point.
            If Target IsNot LstTar Then
                Dim TrnFac As New CoordinateTransformationFactory
                LstGeo = Nothing
                If HasShift(CrdSys) AndAlso HasShift(TarSys) Then
                    LstTrn = TrnFac.CreateFromCoordinateSystems(CrdSys, TarSys).MathTransform
                Else
                    ' As PROJ.4 does, without a datum shift on both sides longitude and latitude
                    ' pass unchanged: to the source's own geographic system, then from the target's.
                    LstTrn = TrnFac.CreateFromCoordinateSystems(CrdSys, GeographicOf(CrdSys)).MathTransform
                    LstGeo = TrnFac.CreateFromCoordinateSystems(GeographicOf(TarSys), TarSys).MathTransform
                End If
                LstTar = Target
            End If
            Dim MthTrn As MathTransform = LstTrn
            Dim GeoTrn As MathTransform = LstGeo
            Dim SrcGeo As Boolean = IsLatLong
            Dim TarGeo As Boolean = Target.IsLatLong
            If PointOffset < 1 Then PointOffset = 1
            For PntItr As Integer = 0 To PointCount - 1
                Dim Idx As Integer = PntItr * PointOffset
                Dim Px As Double = X(Idx)
                Dim Py As Double = Y(Idx)
                Dim Pz As Double = If(Z IsNot Nothing, Z(Idx), 0.0)
                ' ProjNET works in degrees for geographic systems, PROJ.4 callers in radians.
                If SrcGeo Then
                    Px *= Proj4CSharp.RAD_TO_DEG
                    Py *= Proj4CSharp.RAD_TO_DEG
                End If
                Dim ResArr As Double() = MthTrn.Transform(New Double() {Px, Py, Pz})
                Px = ResArr(0) : Py = ResArr(1)
                If ResArr.Length > 2 Then Pz = ResArr(2)
                If GeoTrn IsNot Nothing Then
                    ResArr = GeoTrn.Transform(New Double() {Px, Py, Pz})
                    Px = ResArr(0) : Py = ResArr(1)
                    If ResArr.Length > 2 Then Pz = ResArr(2)
                End If
                If TarGeo Then
                    Px *= Proj4CSharp.DEG_TO_RAD
                    Py *= Proj4CSharp.DEG_TO_RAD
                End If
                X(Idx) = Px
                Y(Idx) = Py
                If Z IsNot Nothing Then Z(Idx) = Pz
            Next
        End Sub

        Private Shared Function GeographicOf(CrdSys As CoordinateSystem) As GeographicCoordinateSystem
            If TypeOf CrdSys Is ProjectedCoordinateSystem Then Return DirectCast(CrdSys, ProjectedCoordinateSystem).GeographicCoordinateSystem
            Return DirectCast(CrdSys, GeographicCoordinateSystem)
        End Function

        Private Shared Function HasShift(CrdSys As CoordinateSystem) As Boolean
            Return GeographicOf(CrdSys).HorizontalDatum.Wgs84Parameters IsNot Nothing
        End Function

    End Class

End Namespace
