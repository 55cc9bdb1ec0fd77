''' <summary>
''' Declares an empty public class that has no fields, members or behavior.
''' </summary>
Public Class classFitsSimpleIO

End Class
