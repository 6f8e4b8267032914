' Declares the storage contract for index rows, configuration and areas, returned as DataViews,
' plus index progress tracking and an IndexStatus value for the index's current state.
Namespace Data
	Friend Interface IRepository
		
		#Region "Methods And Functions"
		
		Function ReadIndex(ByVal whereClause As String) As DataView
		
		Function ReadConfiguration() As DataView
		
		Function ReadAreas() As DataView	

		Sub Update(ByVal dataSet As DataSet)
		
		Sub Delete()
		
		#End Region
		
		#Region "Tracking"
		
		Sub TrackIndexProgress(ByVal current As Integer, ByVal total As Integer)
		
		Sub TrackIndexStart()
		
		Sub TrackIndexFinish()
		
		#End Region
		
		#Region "Properties"
		
		ReadOnly Property IndexProgressCount() As String
		
		ReadOnly Property IndexStatus() As IndexStatus
		
		#End Region
		
	End Interface
	
	''' <summary>
	''' IndexStatus is Public while IRepository is Friend, so code outside the assembly can read
	''' these states.
	''' </summary>
	Public Enum IndexStatus
		
		Okay
		
		ReindexInProgress
		
		InitialIndexInProgress
		
		RequiresReindex
		
		IndexDoesntExist
	
	End Enum
End Namespace
