''' <summary>
''' Lists available picture names and returns a picture by name.
''' </summary>
<Runtime.InteropServices.Guid("4FC41A9B-62AE-40eb-AF80-19E0A98EFB63")> _
Public Interface IOTPredefinedPicturesManager


ReadOnly Property AvailablePictures() As String()

Function GetPicture(ByVal sPictureName As String) As IOTPicture


End Interface
