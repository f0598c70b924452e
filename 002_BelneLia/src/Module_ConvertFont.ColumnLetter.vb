Partial Module Module_ConvertFont

    'Excel
    Public Function Toletter(a As Long) As String
        'hàm dùng để chuyển đổi số sang kí tự để sử dụng trong tên Columns của Table
        Dim B As Long, c As Long
        Dim al As String = ""
        If a < 1 Then Return ""
        ' Subtracting 1 first keeps 26 as Z; 27 gives prefix A plus A.
        B = (a - 1) \ 26
        If B <> 0 Then al = Toletter(B)
        c = (a - 1) Mod 26
        al = al & Chr(c + 65)
        Return al
    End Function

End Module
