' Groups one map feature's record number, geometry, attribute table and owning layer.
Imports MapSuite.Geometry
Public Class FeatureInfo
    Public RecordNumber As Integer
    Public Shape As BaseShape
    Public Data As DataTable
    Public Layer As MapSuite.Layer
End Class
