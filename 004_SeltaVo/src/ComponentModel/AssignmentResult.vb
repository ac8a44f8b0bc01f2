' Enumerates the outcomes of an assignment, with Success as zero.
Namespace ComponentModel

	Public Enum AssignmentResult
		Success = 0
		Cancelled = 1
		AlreadyAssigned = 2
		OwnerDisposed = 3
	End Enum

End Namespace
