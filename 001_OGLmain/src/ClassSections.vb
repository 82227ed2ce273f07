''' <summary>
''' Section shapes, numbered as the TypeNo of the @SECT block. TypeNo 0 means that no section was
''' found, and 4 (T-shape) has no member because nothing draws it.
''' </summary>
Public Class ClassSections

    ' 断面形状 (DrawAllModel が描画する)
    Public Enum DB_Shape
        Square = 1              ' 長方形
        H = 2                   ' Ｉ型
        M = 3                   ' 溝型
        Kanagata3 = 5           ' 山型
        Kanagata1 = 6           ' 薄型直方体
        Hanzai = 7
        B = 8
        Hanzai1 = 9
        P = 10
        Kanagata2 = 11
        Kanagata2_Hanzai = 12
        M_Hanzai = 13
        Kanagata4 = 14
    End Enum

End Class
