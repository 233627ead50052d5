Imports System.Runtime.CompilerServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>
''' Useful Supplemental Extensions For Raster Image References
''' </summary>
Public Module SupExtRasterRef

    ''' <summary>
    ''' The image's corners: lower left, lower right, upper right, upper left
    ''' </summary>
    <Extension()>
    Public Function Corners(ByVal ImgRef As RasterImage) As List(Of Point3d)
        Dim OrgPnt As Point3d = ImgRef.Orientation.Origin
        Dim UaxVec As Vector3d = ImgRef.Orientation.Xaxis, VaxVec As Vector3d = ImgRef.Orientation.Yaxis
        Return New List(Of Point3d) From {OrgPnt, OrgPnt + UaxVec, OrgPnt + UaxVec + VaxVec, OrgPnt + VaxVec}
    End Function

    ''' <summary>
    ''' Pixel under a drawing point: column from the left, row from the top of the image
    ''' </summary>
    ''' <remarks>Points off the image give columns or rows outside the image's size.</remarks>
    Public Function PixelCoord(ByVal ImgRef As RasterImage, ByVal DwgPnt As Point3d) As System.Drawing.Point
        Dim ImgDef As RasterImageDef = ImgRef.ImageDefId.GetObject(OpenMode.ForRead)
        Dim OrgPnt As Point3d = ImgRef.Orientation.Origin
        Dim UaxVec As Vector3d = ImgRef.Orientation.Xaxis, VaxVec As Vector3d = ImgRef.Orientation.Yaxis
        ' Solve DwgPnt = Origin + U s + V t in plan.
        Dim RelVec As Vector3d = OrgPnt.GetVectorTo(DwgPnt)
        Dim DetVal As Double = UaxVec.X * VaxVec.Y - UaxVec.Y * VaxVec.X
        Dim UfrVal As Double = (RelVec.X * VaxVec.Y - RelVec.Y * VaxVec.X) / DetVal
        Dim VfrVal As Double = (UaxVec.X * RelVec.Y - UaxVec.Y * RelVec.X) / DetVal
        Dim ColNum As Integer = CInt(Math.Floor(UfrVal * ImgDef.Size.X))
        Dim RowNum As Integer = CInt(Math.Floor((1.0 - VfrVal) * ImgDef.Size.Y))
        Return New System.Drawing.Point(ColNum, RowNum)
    End Function

End Module
