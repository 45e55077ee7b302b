Imports System.Runtime.Serialization

''' <summary>
''' The CloudPaths rows.
''' </summary>
Public Class CloudPathList
    Inherits List(Of CloudPath)
End Class

''' <summary>
''' A path on the file server for use outside the application.
''' </summary>
<DataContract>
Public Class CloudPathExternal
End Class
