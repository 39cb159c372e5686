''' <summary>
''' Declares only a read-only Name for implementers to supply.
''' </summary>
Public Interface IMetadata
	ReadOnly Property Name() As String

End Interface
