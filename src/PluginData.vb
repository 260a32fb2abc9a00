''' <summary>
''' Holds program-wide state as shared, untyped parallel arrays, where one index ties together the
''' entries of Type, Layer, Location, ChunkSize and the Extra slots. Nested classes group the arrays
''' for reflexives, sections, controls and tabs. Every 100000-bound array has 100001 slots, and
''' TabPages and Tabs.ControlCount have 10001.
''' </summary>
Public Class PluginData
    Public Shared Drawn As Boolean
    Public Shared Type(100000)
    Public Shared Layer(100000)
    Public Shared Location(100000)
    Public Shared ChunkSize(100000)
    Public Shared Extra1(100000)
    Public Shared Extra2(100000)
    Public Shared Extra3(100000)
    Public Shared Extra4(100000)
    Public Shared Extra5(100000)
    Public Shared TabPages(10000) As TabPage

    Public Class Reflexives
        Public Shared ReflexiveCount(100000)
        Public Shared RefLoc(100000)
        Public Shared ReflexiveOffset(100000)
        Public Shared MainReflexiveOffset(100000)
        Public Shared ReflexPosition(100000)
    End Class

    Public Class Sections
        Public Shared First(100000)
        Public Shared Last(100000)
        Public Shared Position(100000)
    End Class

    ''' <summary>
    ''' ReflexCount and Count are untyped shared values stored separately from the per-index arrays.
    ''' </summary>
    Public Class Controls
        Public Shared ReflexCount
        Public Shared Count
        Public Shared ControlNumber(100000)
        Public Shared ReflexiveControlNumber(100000)
        Public Shared ReflexiveControlLoc(100000)
        Public Shared ReflexiveControlLoc2(100000)
        Public Shared ReflexiveTab(100000)
        Public Shared Type(100000)
        Public Shared ReflexiveOffset(100000)
        Public Shared Ident(100000)
    End Class

    Public Class Tabs
        Public Shared ControlCount(10000) As Integer
    End Class

End Class
