' Debug verbosity levels, declared as Deep=0, Normal=1 and None=2.
Namespace Debugging
	Friend Enum DebugLevel
		
		
		Deep
		
		
		Normal
		
		None
	
	
	End Enum
	
End Namespace
