Imports Teigha.Geometry

''' <summary>A straight or bulged piece between two points; the bulge is tan(sweep / 4).</summary>
Public Class Segment

    Public Property BegPnt As Point3d
    Public Property EndPnt As Point3d
    Public Property BulFac As Double
    Public Property EndInd As Integer
    Public Property TagDbl As Double

    Public Sub New()
    End Sub

    Public Sub New(ByVal SegBeg As Point3d, ByVal SegEnd As Point3d)
        BegPnt = SegBeg
        EndPnt = SegEnd
    End Sub

    Public Sub New(ByVal SegBeg As Point3d, ByVal SegEnd As Point3d, ByVal SegBul As Double)
        Me.New(SegBeg, SegEnd)
        BulFac = SegBul
    End Sub

    Public ReadOnly Property MidPnt As Point3d
        Get
            Return New Point3d((BegPnt.X + EndPnt.X) / 2, (BegPnt.Y + EndPnt.Y) / 2, (BegPnt.Z + EndPnt.Z) / 2)
        End Get
    End Property

    Public ReadOnly Property Length2D As Double
        Get
            Return Math.Sqrt((EndPnt.X - BegPnt.X) ^ 2 + (EndPnt.Y - BegPnt.Y) ^ 2)
        End Get
    End Property

    ''' <summary>Rise over plan run; 0 for a vertical or empty segment.</summary>
    Public ReadOnly Property Slope As Double
        Get
            If Length2D = 0 Then Return 0
            Return (EndPnt.Z - BegPnt.Z) / Length2D
        End Get
    End Property

    ''' <summary>The same segment run the other way: the bulge changes sign.</summary>
    Public Function Reversed() As Segment
        Return New Segment(EndPnt, BegPnt, -BulFac) With {.EndInd = EndInd, .TagDbl = TagDbl}
    End Function

    Public Sub Reverse()
        Dim TmpPnt As Point3d = BegPnt
        BegPnt = EndPnt
        EndPnt = TmpPnt
        BulFac = -BulFac
    End Sub

    ''' <summary>
    ''' How the other segment lies on this one in plan: 1 when it joins the same two points the
    ''' same way round, -1 when it runs the other way (reverse it to match), 0 when it does not.
    ''' </summary>
    Public Function Compare2d(ByVal ChkSeg As Segment) As Integer
        If SupExtPoint3d.FuzzEquals(BegPnt, ChkSeg.BegPnt, False) AndAlso SupExtPoint3d.FuzzEquals(EndPnt, ChkSeg.EndPnt, False) Then Return 1
        If SupExtPoint3d.FuzzEquals(BegPnt, ChkSeg.EndPnt, False) AndAlso SupExtPoint3d.FuzzEquals(EndPnt, ChkSeg.BegPnt, False) Then Return -1
        Return 0
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim ChkSeg = TryCast(obj, Segment)
        If ChkSeg Is Nothing Then Return False
        Return BegPnt.IsEqualTo(ChkSeg.BegPnt) AndAlso EndPnt.IsEqualTo(ChkSeg.EndPnt) AndAlso BulFac = ChkSeg.BulFac
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return BegPnt.GetHashCode() Xor EndPnt.GetHashCode()
    End Function

End Class
