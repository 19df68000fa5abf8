''' <summary>
''' Export file formats: CSV, which is 0 and the default, or XLS.
''' </summary>
Public Enum enumExportDateiTypen
	CSV
	XLS
End Enum
