''' <summary>
''' Shared helpers of the clinic program; clsLabResult calls none of them
''' </summary>
Public Class clsOther
End Class
