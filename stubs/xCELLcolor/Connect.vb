' Stand-in for the xCELLcolor add-in that xcSetup installs: the real add-in cannot be had here.
' It holds only what the setup and Regasm read: a COM-visible class with its ProgId and Guid, and
' the file version of its project.
Imports System.Runtime.InteropServices

''' <summary>
''' The add-in's connection class, as Excel finds it through the Addins key.
''' </summary>
<ComVisible(True), ProgId("xCELLcolor.Connect"), Guid("8AD70A69-7CD3-44DC-88EC-C778035424DE")>
Public Class Connect
End Class
