''' <summary>
''' The selected mode tag's model, filled by Form1.ModelData: its bounding box, LODs, and per raw
''' section the raw block, strip indices, triangle lists and decompressed vertices. Read by Save
''' Meta, Inject Meta, the OBJ export and the ModelViewer.
''' </summary>
Public Class ModelData
    Public Shared MinX, MaxX, MinY, MaxY, MinZ, MaxZ, MinU, MaxU, MinV, MaxV As Single
    Public Shared MinnX, MinnY, MinnZ As Single
    Public Shared External As Boolean
    Public Shared TotalSize As Integer
    Public Shared modnum As Integer
    Public Shared LODName() As String
    Public Shared LODName2()() As String
    Public Shared LOD()() As Integer
    Public Shared LODCount() As Integer
    Public Shared ModelOrder() As Integer
    Public Shared ExternalMap() As Integer
    Public Shared RawOffset() As Integer
    Public Shared RawSize() As Integer
    Public Shared RawData()() As Byte
    Public Shared VerticeCount() As Integer
    Public Shared IndiceCount() As Integer
    Public Shared Indices()() As Short
    Public Shared InfoBlockCount() As Integer
    Public Shared IndiceStart()() As Integer
    Public Shared IndiceCount2()() As Integer
    Public Shared FixedIndices()()() As Short
    Public Shared UnkCount1() As Integer
    Public Shared UnkCount2() As Integer
    Public Shared UnkCount3() As Integer

    ''' <summary>Per section, per vertex: position, texture coordinates and normal.</summary>
    Public Class xyz
        Public Shared X()(), Y()(), Z()() As Single
        Public Shared U()(), V()() As Single
        Public Shared nX()(), nY()(), nZ()() As Single
    End Class
End Class
