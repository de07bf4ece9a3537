''' <summary>
''' One track: the locations logged without a break, as CalmerenLocations.GetTracks cuts them.
''' </summary>
Public Class CalmerenTrack
    Inherits CalmerenLocations
End Class

''' <summary>
''' A stretch of a track between stops, as CalmerenLocations.GetRoutes cuts it.
''' </summary>
Public Class CalmerenRoute
    Inherits CalmerenTrack

    Private iStopThreshold As Integer

    Public Sub New(ByVal StopThreshold As Integer)
        iStopThreshold = StopThreshold
    End Sub

    ''' <summary>
    ''' The minutes a location must stand still to end the route.
    ''' </summary>
    Public ReadOnly Property StopThreshold() As Integer
        Get
            Return iStopThreshold
        End Get
    End Property
End Class

''' <summary>
''' The tracks of one log. Like CalmerenLocations.Add does for a location, a track added here takes
''' the display settings copied in with CopyMetaData.
''' </summary>
Public Class CalmerenTracks
    Inherits CollectionBase

    Private lMetaData As New CalmerenLocations

    Public Sub CopyMetaData(ByVal locations As CalmerenLocations)
        lMetaData.CopyMetaData(locations)
    End Sub

    Public Function Add(ByVal track As CalmerenTrack) As Integer
        track.CopyMetaData(lMetaData)
        Return InnerList.Add(track)
    End Function

    Public Function Item(ByVal Index As Integer) As CalmerenTrack
        Return CType(InnerList.Item(Index), CalmerenTrack)
    End Function
End Class

''' <summary>
''' The routes of one log, in the order GetRoutes cuts them.
''' </summary>
Public Class CalmerenRoutes
    Inherits CalmerenTracks
End Class
