''' <summary>
''' Builds the drawable frame model from OGLcommon.SafranInput. MakeModelData turns each input
''' element into a clsElement, looking up its two end nodes and its section by number through
''' SearchNode and SearchSect. The elements are stored in a fresh clsModelData on
''' OGLcommon.ModelData, and calMinMax then computes the padded bounding box returned to the caller.
''' Each element gets its own node and section objects, and all nodes lie in the XY plane.
''' </summary>
Public Class ClassMakeData
    ''' <summary>
    ''' Stays at NodeNo 0 with flags 0 unless SearchNode finds a match.
    ''' </summary>
    Public Class clsNodeXY
        Public NodeNo As Long
        Public Point As New ClassFunction3D.Point3D
        Public U As Integer '=1   X軸方向の移動の可否
        Public V As Integer '=1   Y軸方向の移動の可否
        Public T As Integer '=1   Z軸回転の可否
        Public Sub New()
            NodeNo = 0
            U = 0 : V = 0 : T = 0
        End Sub
    End Class

    Public Class clsSection
        Public SectNo As Integer    '断面番号
        Public TypeNo As Integer    '断面タイプNo.　1: 長方形　2:Ｉ型　3:溝型　4:T型　5:山型　6：薄型直方体
        Public Property P1 As Double '断面パラメータ  [cm]
        Public P2 As Double '断面パラメータ  [cm]
        Public P3 As Double '断面パラメータ　[cm] 
        Public P4 As Double '断面パラメータ　[cm] 
        Public Phi As Double '断面の向き 　[deg]
        Public E As Double '断面用　ヤング率E
        Public G As Double '断面用　横弾性係数G
        Public WoodSectName As String   ''木造断面名
        Public WoodGradeName As String  ''木造　樹種・等級・品質

        Public Sub New()
            SectNo = 0 : TypeNo = 0
            P1 = 0.0# : P2 = 0.0# : P3 = 0.0# : P4 = 0.0#
            Phi = 0.0#
            E = 0.0# : G = 0.0#
            WoodSectName = ""
            WoodGradeName = ""
        End Sub
    End Class

    ''' <summary>
    ''' Node and section objects start empty and are replaced by the lookup results; color defaults
    ''' to blue.
    ''' </summary>
    Public Class clsElement
        Public ElemNo As Long
        Public Node1 As New clsNodeXY    '節点NodeNo1の座標
        Public Node2 As New clsNodeXY
        Public Sect As New clsSection     '断面特性
        Public color As System.Drawing.Color
        Public Sub New()
            ElemNo = 0
            color = System.Drawing.Color.Blue
        End Sub
    End Class


    ''' <summary>
    ''' モデルデータのmax, min　の取得する
    ''' </summary>
    Public Class clsModelData
        Public Xmin As Double = 0.0
        Public Ymin As Double = 0.0
        Public Zmin As Double = 0.0
        Public Xmax As Double = 1.0
        Public Ymax As Double = 1.0
        Public Zmax As Double = 1.0
        Public Elem As New List(Of clsElement)

        ''' <summary>
        ''' Finds the minimum and maximum over both end nodes of every element, or uses 0–1 when
        ''' there are none. It then widens every axis by one twentieth of the larger XY span.
        ''' Example: X 0–10 and Y 0–4 give a pad of 0.5, so Z 0 becomes −0.5–0.5.
        ''' </summary>
        Public Sub calMinMax()
            '初期値
            If Elem.Count > 0 Then
                Xmin = Math.Min(Elem.Min(Function(x) x.Node1.Point.X), Elem.Min(Function(x) x.Node2.Point.X))
                Ymin = Math.Min(Elem.Min(Function(x) x.Node1.Point.Y), Elem.Min(Function(x) x.Node2.Point.Y))
                Zmin = Math.Min(Elem.Min(Function(x) x.Node1.Point.Z), Elem.Min(Function(x) x.Node2.Point.Z))
                Xmax = Math.Max(Elem.Max(Function(x) x.Node1.Point.X), Elem.Max(Function(x) x.Node2.Point.X))
                Ymax = Math.Max(Elem.Max(Function(x) x.Node1.Point.Y), Elem.Max(Function(x) x.Node2.Point.Y))
                Zmax = Math.Max(Elem.Max(Function(x) x.Node1.Point.Z), Elem.Max(Function(x) x.Node2.Point.Z))
            Else
                Xmin = 0 : Ymin = 0 : Zmin = 0 : Xmax = 1.0 : Ymax = 1.0 : Zmax = 1.0
            End If

            '少し幅を拡張
            Dim kakutyou As Double = Math.Max(Math.Abs(Xmax - Xmin), Math.Abs(Ymax - Ymin)) / 20.0
            Xmin = Xmin - kakutyou : Xmax = Xmax + kakutyou
            Ymin = Ymin - kakutyou : Ymax = Ymax + kakutyou
            Zmin = Zmin - kakutyou : Zmax = Zmax + kakutyou
        End Sub
    End Class

    ''' <summary>
    ''' Replaces any previous OGLcommon.ModelData; the ByRef vectors carry the bounds back to the
    ''' caller.
    ''' </summary>
    Public Shared Sub MakeModelData(ByRef ModelMin As OpenTK.Vector3, ByRef ModelMax As OpenTK.Vector3)
        Dim ncount As Long = 0

        ' SafranInput= {modelname, Node(), Elem(), Mat(), Sect(), Load(),Nsec()} 
        OGLcommon.ModelData = New clsModelData

        'safran で入力　するデータ
        Dim ln As List(Of ClassSafran.ClsNode) = OGLcommon.SafranInput.Node
        Dim lm As List(Of ClassSafran.ClsElem) = OGLcommon.SafranInput.Elem
        Dim ls As List(Of ClassSafran.ClsSect) = OGLcommon.SafranInput.Sect

        ' Elements keep input order, and an unknown node or section number still yields an
        ' element.
        For ncount = 0 To lm.Count - 1
            Dim v1 As New clsElement
            v1.ElemNo = lm(ncount).No
            v1.Node1 = SearchNode(lm(ncount).NodeI, ln)
            v1.Node2 = SearchNode(lm(ncount).NodeJ, ln)
            v1.Sect = SearchSect(lm(ncount).SectNo, ls)
            OGLcommon.ModelData.Elem.Add(v1)
        Next
        OGLcommon.ModelData.calMinMax()
        ModelMin.X = OGLcommon.ModelData.Xmin : ModelMin.Y = OGLcommon.ModelData.Ymin : ModelMin.Z = OGLcommon.ModelData.Zmin
        ModelMax.X = OGLcommon.ModelData.Xmax : ModelMax.Y = OGLcommon.ModelData.Ymax : ModelMax.Z = OGLcommon.ModelData.Zmax
    End Sub

    ''' <summary>
    ''' FindIndex takes the first node with that number; with no match, only NodeNo is set and the
    ''' point stays at the origin with flags 0.
    ''' </summary>
    Private Shared Function SearchNode(ByVal NodeNo As Integer, ByRef NodeS As List(Of ClassSafran.ClsNode)) As clsNodeXY
        '節点NodeNoの節点座標点を求める
        Dim v As New clsNodeXY
        Dim ki As Integer = NodeS.FindIndex(Function(x) x.No = NodeNo)
        v.NodeNo = NodeNo
        If ki >= 0 Then
            v.Point.X = NodeS(ki).x
            v.Point.Y = NodeS(ki).y
            ' The input supplies only x and y, so Z is fixed at 0.
            v.Point.Z = 0.0
            v.U = NodeS(ki).U
            v.V = NodeS(ki).V
            v.T = NodeS(ki).T
        End If
        Return v
    End Function

    ''' <summary>
    ''' The first matching section wins; an unknown number leaves the values at 0 and the names
    ''' empty.
    ''' </summary>
    Private Shared Function SearchSect(ByVal SectNo As Integer, ByRef SectS As List(Of ClassSafran.ClsSect)) As clsSection
        '断面SectNoのデータ
        Dim v As New clsSection
        Dim k As Integer = SectS.FindIndex(Function(x) x.No = SectNo)
        v.SectNo = SectNo

        If k >= 0 Then
            v.TypeNo = SectS(k).TypeNo
            v.P1 = SectS(k).P1     '断面パラメータ 1  [cm]
            v.P2 = SectS(k).P2     '断面パラメータ 2  [cm]
            v.P3 = SectS(k).P3     '断面パラメータ 3　[cm] 
            v.P4 = SectS(k).P4     '断面パラメータ 4　[cm] 
            v.Phi = SectS(k).Phi      '断面の向き - XY面内の断面の向き 　[deg]
            v.E = SectS(k).E         '断面用　ヤング率E
            v.G = SectS(k).G         '断面用　横弾性係数G
            v.WoodSectName = SectS(k).WoodSectName
            v.WoodGradeName = SectS(k).WoodGradeName
        End If
        Return v
    End Function
End Class
