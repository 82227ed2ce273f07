' Holds state shared across the program: a Safran input data object that is re-created if it is
' ever Nothing, a model data object, and a tolerance test for doubles.
Imports System.IO.Path

Public Module OGLcommon
	Public Const DOUBLE_EQUAL_THRESHOLD As Double = 0.000001  ' 単精度等価判定用しきい値 ' VBnet から移行 190827
    Private _SafranInput As New ClassSafran.ClsSafranInputData

#Region "データチェック用関数の追加"

    Public Function CompareDouble(val1 As Double, val2 As Double, Optional units As Double = 1.0E-10) As Boolean
        'double型の値が等しいか判定する
        If Math.Abs(val1 - val2) <= units Then
            CompareDouble = True
        Else
            CompareDouble = False

        End If
    End Function

    Public Function SafranInput() As ClassSafran.ClsSafranInputData
        ' If the field has been set to Nothing elsewhere, a new empty instance is created, so the
        ' caller always receives an object.
        If _SafranInput Is Nothing Then
            _SafranInput = New ClassSafran.ClsSafranInputData
        End If
        Return _SafranInput
    End Function

    Public ModelData As New ClassMakeData.clsModelData '新しい型

#End Region 'データチェック用関数の追加


End Module
