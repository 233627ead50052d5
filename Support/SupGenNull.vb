''' <summary>Null values: values that stand for "none" where the type has no Nothing.</summary>
Public Module SupGenNull

#Region "Geometry"

    ''' <summary>The null point: every coordinate 1E+20, which SupExtPoint3d.IsValid rejects.</summary>
    Public ReadOnly Property Point3d As Teigha.Geometry.Point3d
        Get
            Return New Teigha.Geometry.Point3d(1.0E+20, 1.0E+20, 1.0E+20)
        End Get
    End Property

#End Region

End Module
