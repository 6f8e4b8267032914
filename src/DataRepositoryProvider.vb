''' <summary>
''' Names the two repository backends a caller can select: Xml or Sql.
''' </summary>
Public Enum DataRepositoryProvider
	
	Xml
	
	Sql

End Enum
