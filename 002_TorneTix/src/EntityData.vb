''' <summary>
''' Wraps one drawing entity, identified by its ObjectId, opening its database object for read when
''' constructed and holding a classification name that callers set; disposal uses the IDisposable
''' pattern with a guard flag.
''' </summary>
Public Class EntityData : Implements IDisposable
   Private Disposed As Boolean = False
   Private _ClaNam As String
   Private _EntOid As Teigha.DatabaseServices.ObjectId
   Private _EntObj As Teigha.DatabaseServices.DBObject
   Public Function GetClasses() As List(Of String)
      Return New List(Of String)
   End Function
   Public Property Classification() As String
      Get
         Return _ClaNam
      End Get
      Set(value As String)
         _ClaNam = value
      End Set
   End Property
   Public Function GetFields(ClsNam As String) As List(Of SupExtDataTable.DataField)
      Return New List(Of SupExtDataTable.DataField)
   End Function
   Public Sub New(EntOid As Teigha.DatabaseServices.ObjectId)
      _EntOid = EntOid
      ' The object is opened read-only, so this wrapper can inspect it but not modify it.
      _EntObj = _EntOid.GetObject(Teigha.DatabaseServices.OpenMode.ForRead)
   End Sub

   Protected Overridable Sub Dispose(Disposing As Boolean)
      If Not Disposed Then
         If Disposing Then
         End If
      End If
      ' Because the flag is set after the check, any later call to Dispose skips the inner block.
      Disposed = True
   End Sub

   Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
End Class
