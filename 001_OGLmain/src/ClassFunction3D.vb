''' <summary>
''' A serializable 3-D point and vector type with arithmetic operators, dot and cross products,
''' length, normalising and rounding. Rotate applies an axis-angle rotation matrix and rounds the
''' result to 8 decimals. Angle360 calls Rotate and DistanceTo repeatedly to find the turn about an
''' axis that brings this point closest to a target. It samples quarter turns first, then narrows
''' the range by halving, and returns degrees. Dividing by zero and normalising a zero vector both
''' give the origin, so zero input yields fixed results instead of NaN.
''' </summary>
Public Class ClassFunction3D
    <Serializable()>
    Public Class Point3D
        '３次元空間の点を示すクラス
        Public X As Double      '座標
        Public Y As Double      '座標
        Public Z As Double      '座標

        '演算
        Public Sub New(Optional ByVal xx As Double = 0.0, Optional ByVal yy As Double = 0.0, Optional ByVal zz As Double = 0.0)
            X = xx
            Y = yy
            Z = zz
        End Sub

        Public Sub New()
            X = 0.0
            Y = 0.0
            Z = 0.0
        End Sub

        Public Overloads Shared Operator *(ByVal a As Point3D, ByVal b As Double) As Point3D
            Return New Point3D(a.X * b, a.Y * b, a.Z * b)
        End Operator

        Public Overloads Shared Operator *(ByVal b As Double, ByVal a As Point3D) As Point3D
            Return a * b
        End Operator

        Public Overloads Shared Operator /(ByVal a As Point3D, ByVal b As Double) As Point3D
            ' A zero divisor returns the origin (0,0,0) instead of infinite or NaN coordinates.
            If b = 0.0 Then
                Return New Point3D
            Else
                Return New Point3D(a.X / b, a.Y / b, a.Z / b)
            End If
        End Operator

        Public Overloads Shared Operator +(ByVal a As Point3D, ByVal b As Point3D) As Point3D
            Return New Point3D(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Overloads Shared Operator -(ByVal a As Point3D, ByVal b As Point3D) As Point3D
            Return New Point3D(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Overloads Shared Operator -(ByVal a As Point3D) As Point3D
            Return New Point3D(-a.X, -a.Y, -a.Z)
        End Operator

        ''' <summary>
        ''' Worked example: (1,0,0) × (0,1,0) gives (0·0−0·1, 0·0−1·0, 1·1−0·0) = (0,0,1); swapping
        ''' the operands flips the sign.
        ''' </summary>
        Friend Function CrossProduct(ByVal Vec As Point3D) As Point3D
            '外積(this × p)　を求める
            Return New Point3D(Y * Vec.Z - Z * Vec.Y, Z * Vec.X - X * Vec.Z, X * Vec.Y - Y * Vec.X)
        End Function

        Friend Function DotProduct(ByVal Vec As Point3D) As Double
            '内積（this・Vec）　を求める
            Return X * Vec.X + Y * Vec.Y + Z * Vec.Z
        End Function

        Friend Function GetLength() As Double
            '長さを返す
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Function

        Friend Function Normalize() As Point3D
            '正規化
            '単位ベクトルにする
            Dim L As Double = GetLength()
            If L = 0 Then : Return New Point3D
            Else : Return Me / L
            End If
        End Function

        Friend Function DistanceTo(ByVal Pt As Point3D) As Double
            'ptとの間の距離を求める
            Dim dx As Double = X - Pt.X
            Dim dy As Double = Y - Pt.Y
            Dim dz As Double = Z - Pt.Z
            Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
        End Function

        ''' <summary>
        ''' Halves are rounded away from zero; Rotate uses the default 8 decimals to remove
        ''' floating-point residue such as 6e-17.
        ''' </summary>
        Friend Function Round(Optional ByVal digit As Integer = 8) As Point3D
            '指定された行数の係数で、四捨五入する

            Dim xx As Double = Math.Round(X, digit, MidpointRounding.AwayFromZero)
            Dim yy As Double = Math.Round(Y, digit, MidpointRounding.AwayFromZero)
            Dim zz As Double = Math.Round(Z, digit, MidpointRounding.AwayFromZero)
            Return New Point3D(xx, yy, zz)
        End Function


        Friend Sub Copy(ByVal Pt As Point3D)
            X = Pt.X
            Y = Pt.Y
            Z = Pt.Z
        End Sub

        Friend Function Angle(ByVal Vec As Point3D) As Double
            '自身と引数の方向ベクトルとの間の角度（0～180°）を求める
            Dim Aa As Double
            Dim N1 As Point3D = Normalize()    '正規化（単位ベクトルにする）
            Dim N2 As Point3D = Vec.Normalize()  '〃
            ' If either vector has zero length its normalised form is the origin, so cosa is 0 and
            ' the method returns π/2.
            Dim cosa As Double = N1.X * N2.X + N1.Y * N2.Y + N1.Z * N2.Z     'コサイン

            If Math.Abs(cosa) <= 0.00001 Then
                Return Math.PI / 2
            Else
                ' sqrt(1/cos²−1) is |tan|, so Atan gives an angle in [0, π/2) and the sign of cosa
                ' is restored below; example: cosa = −0.7071 gives TanA = 1, Aa = π/4, then π −
                ' π/4 = 3π/4.
                Dim TanA As Double   'タンジェント
                ' Near ±1 the tangent is forced to 0, which avoids a square root of a tiny or
                ' negative value; cosa near −1 still ends as π.
                If Math.Abs(cosa) >= 0.99999 Then : TanA = 0
                Else : TanA = Math.Sqrt(1 / (cosa * cosa) - 1)
                End If
                Aa = Math.Atan(TanA)
                If cosa < 0 Then : Aa = Math.PI - Aa       '第2象限の場合
                End If
                If Math.Abs(Aa) <= 0.0001 Then : Aa = 0#
                End If
                Return Aa
            End If

        End Function

        ''' <summary>
        ''' Multiplies this point by the Rodrigues matrix for the unit axis n, turning it r radians
        ''' right-handedly about an axis through the origin. Example: (1,0,0) about (0,0,1) by π/2
        ''' gives (6e-17, 1, 0), rounded to (0,1,0). A zero axis makes the result cos r times this
        ''' point.
        ''' </summary>
        Friend Function Rotate(ByVal n As Point3D, ByVal r As Double) As Point3D
            'ｎを軸に　ｒラジアン回転させる

            Dim M As Point3D = New Point3D
            Dim SinR As Double = Math.Sin(r)
            Dim CosR As Double = Math.Cos(r)

            n = n.Normalize()

            '回転行列を用いる
            M.X = X * (n.X * n.X * (1 - CosR) + CosR) + Y * (n.Y * n.X * (1 - CosR) - n.Z * SinR) + Z * (n.Z * n.X * (1 - CosR) + n.Y * SinR)
            M.Y = X * (n.X * n.Y * (1 - CosR) + n.Z * SinR) + Y * (n.Y * n.Y * (1 - CosR) + CosR) + Z * (n.Z * n.Y * (1 - CosR) - n.X * SinR)
            M.Z = X * (n.X * n.Z * (1 - CosR) - n.Y * SinR) + Y * (n.Y * n.Z * (1 - CosR) + n.X * SinR) + Z * (n.Z * n.Z * (1 - CosR) + CosR)
            '端数処理
            Return M.Round()
        End Function

        ''' <summary>
        ''' Returns, in degrees from 0 to 360, the turn about N that carries this point closest to
        ''' Lp2, compared by position without normalising lengths. Example: this = (1,0,0), N =
        ''' (0,0,1), Lp2 = (0,1,0): the π/2 sample lands exactly on Lp2, refinement is skipped and
        ''' 90 is returned.
        ''' </summary>
        Friend Function Angle360(ByVal Lp2 As Point3D, ByVal N As Point3D) As Double
            '法線（平面の）をNとする
            'N’に直交する任意の単位ベクトルをMとする
            'M’を軸にM'をN'を軸にｑだけ回転させたベクトル（点）M’' と　Ｌｐ2 が一致する（逆回転で一致する）ような　ｑを回転させる
            'そのqを自分と第1引数の方向ベクトルとの間の角度（0～360°）とする

            Dim dist() As Double = New Double(4) {}

            '４分割して最も　Ａ'とLp2が近い物を探す
            Dim M As Point3D
            Dim rad As Double
            ' st moves only on a strictly smaller distance, so on ties the earliest sample wins.
            Dim st As Integer = 1
            ' Slots 1–4 of dist hold the distances for samples at 0, 90, 180 and 270 degrees; slot
            ' 0 is unused.
            For i = 1 To 4
                Select Case i
                    Case 1 : rad = 0
                    Case 2 : rad = Math.PI / 2
                    Case 3 : rad = Math.PI
                    Case 4 : rad = Math.PI / 2 * 3
                End Select
                M = Rotate(N, rad)
                dist(i) = Math.Sqrt((M.X - Lp2.X) * (M.X - Lp2.X) + (M.Y - Lp2.Y) * (M.Y - Lp2.Y) + (M.Z - Lp2.Z) * (M.Z - Lp2.Z))
                dist(i) = M.DistanceTo(Lp2)
                If dist(i) < dist(st) Then : st = i
                End If
            Next i
            '近い物が1の時　2と4を調べる
            '近い物が2の時　1と3を調べる　　以下同様
            '（近い物とその隣を調べる　）
            Dim st2 As Integer
            ' The chosen quarter lies between the nearest sample and whichever of its two
            ' neighbours is nearer; for st = 1 this gives 0–90° or 270–360°.
            Select Case st
                Case 1 : If dist(2) < dist(4) Then : st2 = 1 : Else : st2 = 4 : End If
                Case 2 : If dist(1) < dist(3) Then : st2 = 1 : Else : st2 = 2 : End If
                Case 3 : If dist(2) < dist(4) Then : st2 = 2 : Else : st2 = 3 : End If
                Case 4 : If dist(1) < dist(3) Then : st2 = 4 : Else : st2 = 3 : End If
            End Select

            'regionを設定する
            Dim st1, st3 As Double
            ' Quarter 4 ends at 2π, not 0, so the range stays increasing and the result can
            ' approach 360.
            Select Case st2
                Case 1 : st1 = 0 : st3 = Math.PI / 2
                Case 2 : st1 = Math.PI / 2 : st3 = Math.PI
                Case 3 : st1 = Math.PI : st3 = Math.PI / 2 * 3
                Case 4 : st1 = Math.PI / 2 * 3 : st3 = Math.PI * 2
            End Select

            '３分割法
            If dist(st) > 0.000001 Then   '最近傍の点と　Lp2　が一致していない時
                ' st1 and st3 bracket the answer, and dist(1) and dist(2) hold their distances.
                ' Each pass moves the farther end to the midpoint until the bracket is at most
                ' 0.001 rad wide.
                M = Rotate(N, st1)
                dist(1) = Math.Sqrt((M.X - Lp2.X) * (M.X - Lp2.X) + (M.Y - Lp2.Y) * (M.Y - Lp2.Y) + (M.Z - Lp2.Z) * (M.Z - Lp2.Z))
                dist(1) = M.DistanceTo(Lp2)
                M = Rotate(N, st3)
                dist(2) = Math.Sqrt((M.X - Lp2.X) * (M.X - Lp2.X) + (M.Y - Lp2.Y) * (M.Y - Lp2.Y) + (M.Z - Lp2.Z) * (M.Z - Lp2.Z))
                dist(2) = M.DistanceTo(Lp2)
                While Math.Abs(st3 - st1) > 0.001
                    ' Equal distances at both ends put the target midway, so both ends collapse to
                    ' the midpoint and the loop ends.
                    If Math.Abs(dist(1) - dist(2)) <= 0.00001 Then  'ultimately end
                        st1 = (st1 + st3) / 2#
                        st3 = st1
                    ElseIf dist(1) < dist(2) Then
                        st3 = (st1 + st3) / 2#
                        M = Rotate(N, st3)
                        dist(2) = Math.Sqrt((M.X - Lp2.X) * (M.X - Lp2.X) + (M.Y - Lp2.Y) * (M.Y - Lp2.Y) + (M.Z - Lp2.Z) * (M.Z - Lp2.Z))
                        dist(2) = M.DistanceTo(Lp2)
                        If Math.Abs(dist(2)) <= 0.00001 Then : st1 = st3
                        End If
                    Else
                        st1 = (st1 + st3) / 2#
                        M = Rotate(N, st1)
                        dist(1) = Math.Sqrt((M.X - Lp2.X) * (M.X - Lp2.X) + (M.Y - Lp2.Y) * (M.Y - Lp2.Y) + (M.Z - Lp2.Z) * (M.Z - Lp2.Z))
                        dist(1) = M.DistanceTo(Lp2)
                        If Math.Abs(dist(1)) <= 0.00001 Then : st3 = st1
                        End If
                    End If
                End While
            Else
                ' The nearest sample already lies within 1e-6 of Lp2, so its angle is used
                ' directly.
                Select Case st
                    Case 1 : st1 = 0#
                    Case 2 : st1 = Math.PI / 2
                    Case 3 : st1 = Math.PI
                    Case 4 : st1 = Math.PI / 2 * 3
                End Select
            End If

            ' Values within 0.00001 of 0, 90, 180 or 270 are snapped to hide residue left by
            ' Rotate.
            Dim Deg As Double = st1 * 180 / Math.PI
            If Math.Abs(Deg) <= 0.00001 Then : Deg = 0#
            ElseIf Math.Abs(Deg - 90.0#) <= 0.00001 Then : Deg = 90.0#
            ElseIf Math.Abs(Deg - 180.0#) <= 0.00001 Then : Deg = 180.0#
            ElseIf Math.Abs(Deg - 270#) <= 0.00001 Then : Deg = 270.0#
            End If


            Return Deg
        End Function

    End Class

End Class
