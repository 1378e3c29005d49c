' Shares two name constants and four lists across the whole program; each list stays Nothing until
' some code assigns a new instance to it.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD.DatabaseServices

Module Globals

	Public Const psPipesName As String = "PS_Pipes"
	Public Const psStructureName As String = "PS_Structure"
	
	Public existingSolidList As List(Of Tuple(Of ObjectId, String, Handle))
	Public pipeStructureHandles As List(Of Handle)
	Public createdIds As List(Of Tuple(Of ObjectId, Handle))
	
	Public notCreatedPipesStructures As List(Of Tuple(Of String, String, String))

End Module
