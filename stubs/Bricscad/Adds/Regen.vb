' Stand-in for the BricsCAD host: the regeneration through the drawable overrules (RegenOverrule of
' FigLabInf). Editor.Regen hands each entity of the current space to the drawable overrules registered
' for its class (while overruling is on), with a WorldDraw whose geometry keeps what they draw: lines,
' arcs and texts, each with the true colour of the traits then; the host program prints it.
Imports System.Globalization
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Teigha.GraphicsInterface
    Public Enum ArcType
        ArcSimple = 0
        ArcSector = 1
        ArcChord = 2
    End Enum

    Partial Public Class SubEntityTraits
        Public Property TrueColor As Teigha.Colors.EntityColor
    End Class

    Partial Public Class WorldGeometry
        Friend Traits As SubEntityTraits
        ''' <summary>What was drawn, one item each ("line x,y,z - x,y,z", "arc ...", "text "..." at x,y,z"), with its true colour.</summary>
        Public ReadOnly StubDrawn As New List(Of String)
        Friend Sub StubNote(item As String, ParamArray pts As Point3d())
            Dim PntStr = String.Join(" - ", pts.Select(Function(p) String.Format(CultureInfo.InvariantCulture, "{0:0.###},{1:0.###},{2:0.###}", p.X, p.Y, p.Z)))
            Dim ClrStr = If(Traits Is Nothing OrElse Traits.TrueColor Is Nothing, "", String.Format(" colour {0},{1},{2}", Traits.TrueColor.Red, Traits.TrueColor.Green, Traits.TrueColor.Blue))
            StubDrawn.Add(item & " " & PntStr & ClrStr)
        End Sub
        Public Function Text(position As Point3d, normal As Vector3d, direction As Vector3d, message As String, raw As Boolean, textStyle As TextStyle) As Boolean
            StubNote("text """ & message & """ at", position)
            Return True
        End Function
        Public Function CircularArc(start As Point3d, point As Point3d, endingPoint As Point3d, arcType As ArcType) As Boolean
            StubNote("arc", start, point, endingPoint)
            Return True
        End Function
    End Class

    Partial Public Class WorldDraw
        Public Sub New()
            Geometry.Traits = SubEntityTraits
        End Sub
    End Class
End Namespace

Namespace Bricscad.EditorInput
    Partial Public Class Editor
        ''' <summary>What the drawable overrules drew at the last regeneration: "type handle: item" (stand-in hook, read by the host).</summary>
        Public Shared ReadOnly StubRegenDrawn As New List(Of String)
        Friend Sub StubRegen()
            StubRegenDrawn.Clear()
            If Not Teigha.Runtime.Overrule.Overruling Then Return
            For Each Ent In m_Doc.Database.StubObjects().OfType(Of Entity)().Where(Function(e) Not e.IsErased AndAlso e.OwnerId = m_Doc.Database.CurrentSpaceId).ToList()
                For Each Reg In Teigha.Runtime.Overrule.StubRegistered().Where(Function(k) TypeOf k.Value Is Teigha.GraphicsInterface.DrawableOverrule AndAlso Ent.GetRXClass().IsDerivedFrom(k.Key)).ToList()
                    Dim WldDrw As New Teigha.GraphicsInterface.WorldDraw()
                    CType(Reg.Value, Teigha.GraphicsInterface.DrawableOverrule).WorldDraw(Ent, WldDrw)
                    StubRegenDrawn.AddRange(WldDrw.Geometry.StubDrawn.Select(Function(d) Ent.GetType().Name & " " & Ent.Handle.ToString() & ": " & d))
                Next
            Next
        End Sub
    End Class
End Namespace
