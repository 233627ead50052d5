Imports System.Runtime.CompilerServices

Imports Teigha.DatabaseServices
Imports Teigha.Geometry


''' <summary>
''' As a Structure this is copied on assignment and when read from a list, so changing a field on
''' such a copy leaves the stored entry unchanged.
''' </summary>
Friend Structure NetPipe ' Represents a pipe connecting two components
    Public PipOid As ObjectId ' pipe object id
    Public PipNam As String ' name
    Public PipDes As String ' description
    ''' <summary>
    ''' Each end keeps both a name and an object id. In a default instance the names are Nothing and
    ''' the ids are unset until filled.
    ''' </summary>
    Public BegStr As String ' name of starting structure
    Public BegOid As ObjectId ' object id of starting structure
    Public EndStr As String ' name of ending structure
    Public EndOid As ObjectId ' object id of ending structure
    Public PipSiz As Double ' size
    Public PipMat As String ' material
    Public PipThk As Double ' wall thickness
    Public BegPnt As Point2d ' location of beginning cardinal point on entity
    Public BegInv As Double ' invert of beginning cardinal point
    Public EndPnt As Point2d ' location of ending cardinal point on entity
    Public EndInv As Double ' invert of ending cardinal point
    Public TypNam As String ' subtype
End Structure 'NetPipe

''' <summary>
''' Also a Structure, so the same copy-on-assignment rule applies.
''' </summary>
Friend Structure NetStructure ' Represents a network component such as a manhole, valve, or meter station
    Public StrOid As ObjectId ' object ide
    Public StrNam As String ' name
    Public StrDes As String ' description
    Public StrAng As Double ' angle
    Public StrDia As Double ' diameter
    Public StrLen As Double ' length
    Public StrWid As Double ' width
    Public StrMat As String ' material
    Public StrThk As Double ' wall thickness
    Public RimLoc As Point2d ' rim location
    Public RimElv As Double ' rim elevation
    Public SmpElv As Double ' sump elevation
    Public InvInn As Double ' inside invert
    Public InvOut As Double ' outside invert
    Public TypNam As String ' subtype
End Structure 'NetStructure
