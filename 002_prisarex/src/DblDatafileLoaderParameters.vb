' Groups the settings a data-file load takes: file, source, fields and name.
Imports trig.extensions


Public Structure DblDatafileLoaderParameters
    Public file As String
    Public datasource As String
    Public struct As List(Of DblFieldInfo)
    Public name As String
    Public imex As Boolean
End Structure
