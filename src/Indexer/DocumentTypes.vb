' Document formats the indexer distinguishes, from Html to plain Text.
Namespace Indexer
	Public Enum DocumentTypes
		
		Html
		
		PDF
		
		Word
		
		Excel
		
		PowerPoint
		
		Text
	
	End Enum
End Namespace
