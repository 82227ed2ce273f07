''' <summary>
''' Point2D is a reference class. Every operator returns a new instance, so operands are never
''' modified.
''' </summary>
Public Class ClassFunction2D
    <Serializable()>
    Public Class Point2D
        '２次元空間の点を示すクラス
        Const deltL As Double = 0.000001
        '微小距離　１µｍ
        Public X As Double      '座標
        Public Y As Double      '座標

        '演算
        Public Sub New(Optional ByVal xx As Double = 0.0, Optional ByVal yy As Double = 0.0)
            X = xx
            Y = yy
        End Sub

        Public Sub New()
            X = 0.0
            Y = 0.0
        End Sub

        Public Overloads Shared Operator *(ByVal a As Point2D, ByVal b As Double) As Point2D
            Return New Point2D(a.X * b, a.Y * b)
        End Operator

        Public Overloads Shared Operator *(ByVal b As Double, ByVal a As Point2D) As Point2D
            Return a * b
        End Operator

        ''' <summary>
        ''' Dividing by zero gives (0,0) rather than Infinity or NaN. Normalize depends on this.
        ''' </summary>
        Public Overloads Shared Operator /(ByVal a As Point2D, ByVal b As Double) As Point2D
            If b = 0.0 Then
                Return New Point2D
            Else
                Return New Point2D(a.X / b, a.Y / b)
            End If
        End Operator

        Public Overloads Shared Operator +(ByVal a As Point2D, ByVal b As Point2D) As Point2D
            Return New Point2D(a.X + b.X, a.Y + b.Y)
        End Operator

        Public Overloads Shared Operator -(ByVal a As Point2D, ByVal b As Point2D) As Point2D
            Return New Point2D(a.X - b.X, a.Y - b.Y)
        End Operator

        Public Overloads Shared Operator -(ByVal a As Point2D) As Point2D
            Return New Point2D(-a.X, -a.Y)
        End Operator

        Friend Function GetLength() As Double
            '長さを返す
            Return Math.Sqrt(X * X + Y * Y)
        End Function

        Friend Function Normalize() As Point2D
            '正規化
            '単位ベクトルにする
            Dim L As Double = GetLength()
            ' A zero-length vector normalises to (0,0), not NaN.
            If L = 0 Then : Return New Point2D
            Else : Return Me / L
            End If
        End Function

        Friend Function DistanceTo(ByVal Pt As Point2D) As Double
            'ptとの間の距離を求める
            Dim dx As Double = X - Pt.X
            Dim dy As Double = Y - Pt.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        ''' <summary>
        ''' Math.Round accepts only 0 to 15 digits. AwayFromZero rounds 2.5 to 3 and -2.5 to -3 at 0
        ''' digits.
        ''' </summary>
        Friend Function Round(Optional ByVal digit As Integer = 8) As Point2D
            '指定された行数の係数で、四捨五入する
            Dim xx As Double = Math.Round(X, digit, MidpointRounding.AwayFromZero)
            Dim yy As Double = Math.Round(Y, digit, MidpointRounding.AwayFromZero)
            Return New Point2D(xx, yy)
        End Function


        Friend Sub Copy(ByVal Pt As Point2D)
            X = Pt.X
            Y = Pt.Y
        End Sub

        ''' <summary>
        ''' Returns the signed angle in radians from this vector to V2, counterclockwise positive.
        ''' The result lies between -π/2 and 3π/2, not 0 to 2π. For example, (1,0) to (0,-1) gives
        ''' -π/2, and (1,0) to (-1,-1) gives 5π/4.
        ''' </summary>
        Friend Function Angle(ByVal V2 As Point2D) As Double
            Dim BaseV1 As Double = GetLength()
            Dim BaseV2 As Double = V2.GetLength()
            ' Returns 0 early only when both vectors are shorter than 1 µm. If only one is zero,
            ' it normalises to (0,0), so Dot and Cross are both 0 and the result is still 0.
            If BaseV1 <= deltL And BaseV2 <= deltL Then
                Return 0
            End If

            Dim Dot As Double
            Dim Theta As Double
            Dim Cross As Double

            Dim N As Point2D = Normalize()
            Dim NN As Point2D = V2.Normalize()
            Dot = N.X * NN.X + N.Y * NN.Y
            Cross = N.X * NN.Y - N.Y * NN.X

            ' A nearly zero dot product is treated as perpendicular, so Atan never divides by a
            ' tiny Dot.
            If Math.Abs(Dot) <= 0.0001 Then
                Theta = Math.Sign(Cross) * Math.PI / 2
            Else
                Theta = Math.Atan(Cross / Dot)
            End If
            ' Both branches add π, so any Dot < 0 moves the Atan result into the left half-plane.
            If Cross <= 0 And Dot < 0 Then
                Theta = Theta + Math.PI
            ElseIf Cross >= 0 And Dot < 0 Then
                Theta = Theta + Math.PI
            End If
            Return Theta
        End Function
    End Class
End Class
