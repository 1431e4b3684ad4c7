Namespace Models
	''' <summary>Semantische Rolle eines Chat-Ereignisses.</summary>
	Public Enum ChatRole
		User
		Assistant
		SystemMessage
		''' <summary>
		''' The brackets are needed because Error is a reserved word in Visual Basic.
		''' </summary>
		[Error]
	End Enum
End Namespace
