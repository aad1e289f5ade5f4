' The caller's rows that Set_Structure reads: user (T000), years (T010) and unit prices (T020).
Public Class UserRow
    Public Property L000 As Integer
    Public Property L001 As Integer
    Public Property A000 As String
    Public Property N000 As Boolean
    Public Property I000 As Integer
    Public Property I001 As Integer
End Class

Public Class YearRow
    Public Property L010 As Integer
    Public Property L011 As Single
    Public Property A010 As String
End Class

Public Class PriceRow
    Public Property L010 As Integer
    Public Property L011 As Integer
    Public Property L012 As Integer
    Public Property L013 As Integer
    Public Property L014 As Integer
End Class
