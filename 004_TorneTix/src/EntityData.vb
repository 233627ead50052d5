Imports System
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors

''' <summary>
''' EntityData : Base Class for managing AutoCAD entity based database tables.
''' </summary>
''' <remarks></remarks>
Public Class EntityData
    Implements IDisposable
    Private Disposed As Boolean = False
    ''' <summary>
    ''' Stays Nothing until Classification is set; no member here checks it before use.
    ''' </summary>
    Private _ClaNam As String           ' Name of Current Entity Classification
    ''' <summary>
    ''' GetClasses : Gets List of Entity Data Classifications.
    ''' </summary>
    ''' <returns>The List of Classification Names.</returns>
    ''' <remarks></remarks>
    Public Function GetClasses() As List(Of String)

        GetClasses = New List(Of String)

    End Function
    ''' <summary>
    ''' Classification : Gets or Sets Entity Data Classification.
    ''' </summary>
    ''' <value>The Current Classification Name.</value>
    ''' <returns>The Current Classification Name.</returns>
    ''' <remarks></remarks>
    Public Property Classification() As String
        Get
            Return (_ClaNam)
        End Get
        Set(ByVal value As String)
            _ClaNam = value
        End Set
    End Property
    ''' <summary>
    ''' GetFields : Gets List of Data Fields used for specified Classification.
    ''' </summary>
    ''' <param name="ClsNam">The Name of the Classification.</param>
    ''' <returns>List of Fields as DataField objects.</returns>
    ''' <remarks></remarks>
    Public Function GetFields(ByVal ClsNam As String) As List(Of SupExtDataTable.DataField)

        GetFields = New List(Of SupExtDataTable.DataField)

    End Function
#Region " IDisposable Support "
    Private _EntOid As ObjectId             ' Entity ObjectId
    Private _EntObj As DBObject             ' Entity Object Handle
    ''' <summary>
    ''' New : Creates an Instance of the EntityData Object for the Specified ObjectId.
    ''' </summary>
    ''' <param name="EntOid">The ObjectId of the Entity to be Manipulated.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal EntOid As ObjectId)

        _EntOid = EntOid
        ' GetObject opens through the database's top transaction, so a transaction must already be
        ' open when this runs, and _EntObj is only usable while that transaction lives. It is
        ' opened read-only; changes need a write open first.
        _EntObj = _EntOid.GetObject(OpenMode.ForRead)

    End Sub
    ''' <summary>
    ''' Dispose : Handles Object Disposal
    ''' </summary>
    ''' <param name="Disposing">True if Object is being Disposed.</param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal Disposing As Boolean)

        ' The flag turns any later Dispose call into a no-op.
        If Not Disposed Then
            If Disposing Then
            End If
        End If
        Disposed = True

    End Sub
    ''' <summary>
    ''' Dispose : Public Method to Affect Disposal
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Stops the runtime from calling a finalizer once cleanup has already run through Dispose.
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
