' Picks a storage backend once, in the constructor, from the configured DataRepository setting,
' and forwards every IRepository read, update, delete and index-tracking call to it unchanged.
' Callers work through one Repository object, and all their calls reach the same provider instance
' for that object's lifetime. A later configuration change affects only Repository objects created
' after it.
Namespace Data
    Friend Class Repository
        Implements IRepository

        ''' <summary>
        ''' Assigned only in the constructor; no member here adds logic before or after delegating
        ''' to it.
        ''' </summary>
        Private _provider As IRepository

        ''' <summary>The store that Configuration.Current.DataRepository names.</summary>
        Friend Sub New()
            ' Only the Sql value selects the SQL store; every other value of DataRepository,
            ' present or added later, falls through to the XML store.
            If Configuration.Current.DataRepository = DataRepositoryProvider.Sql Then
                _provider = New SqlRepository()
            Else
                _provider = New XmlRepository()
            End If
        End Sub
        Public Function ReadIndex(ByVal whereClause As String) As System.Data.DataView Implements IRepository.ReadIndex
            Return _provider.ReadIndex(whereClause)
        End Function

        Public Function ReadAreas() As System.Data.DataView Implements IRepository.ReadAreas
            Return _provider.ReadAreas()
        End Function

        Public Function ReadConfiguration() As System.Data.DataView Implements IRepository.ReadConfiguration
            Return _provider.ReadConfiguration()
        End Function

        Public Sub Update(ByVal dataSet As System.Data.DataSet) Implements IRepository.Update
            _provider.Update(dataSet)
        End Sub

        Public Sub Delete() Implements IRepository.Delete
            _provider.Delete()
        End Sub

        Public Sub TrackIndexProgress(ByVal current As Integer, ByVal total As Integer) Implements IRepository.TrackIndexProgress
            _provider.TrackIndexProgress(current, total)
        End Sub

        Public Sub TrackIndexStart() Implements IRepository.TrackIndexStart
            _provider.TrackIndexStart()
        End Sub

        Public Sub TrackIndexFinish() Implements IRepository.TrackIndexFinish
            _provider.TrackIndexFinish()
        End Sub

        Public ReadOnly Property IndexProgressCount() As String Implements IRepository.IndexProgressCount
            Get
                Return _provider.IndexProgressCount
            End Get
        End Property

        ''' <summary>
        ''' Not cached: each read asks the provider again, so callers that read it several times can
        ''' see different values if the store changes in between.
        ''' </summary>
        Public ReadOnly Property IndexStatus() As IndexStatus Implements IRepository.IndexStatus
            Get
                Return _provider.IndexStatus
            End Get
        End Property
    End Class
End Namespace
