''' <summary>
''' Holds the plain data containers for one frame model: nodes, elements, sections, several kinds of
''' load, springs, rigid entries, frame ratios and rigid floor groups, all gathered in
''' ClsSafranInputData. None of the types has behavior. They refer to each other only by integers
''' such as NodeI, NodeJ, SectNo, NodeNo and ElemNo, never by object references, and nothing here
''' checks that those numbers match an existing No.
''' </summary>
Public Class ClassSafran

    Public Class ClsNode
        Public No As Integer = 0
        Public x As Double = 0.0
        Public y As Double = 0.0
        Public U As Integer = 0
        Public V As Integer = 0
        Public T As Integer = 0
    End Class

    ''' <summary>
    ''' An element refers to its two end nodes and its section by number only, so renumbering nodes
    ''' or sections means updating these fields by hand.
    ''' </summary>
    Public Class ClsElem
        Public No As Integer = 0
        Public NodeI As Integer = 0
        Public NodeJ As Integer = 0
        Public CondI As Integer = 0
        Public CondJ As Integer = 0
        Public SectNo As Integer = 0
        Public RigidNo As Integer = 0

    End Class

    Public Class ClsSect
        Public No As Integer = 0
        Public TypeNo As Integer = 0   '断面形状
        Public P1 As Double = 0.0     'パラメーター1
        Public P2 As Double = 0.0     'パラメーター2
        Public P3 As Double = 0.0     'パラメーター3
        Public P4 As Double = 0.0     'パラメーター4
        Public Phi As Double = 0.0    '断面性能の低減係数
        Public E As Double = 0.0
        Public G As Double = 0.0
        Public WoodSectName As String = ""
        Public WoodGradeName As String = ""
    End Class

    ''' <summary>
    ''' LoadCase has no initializer, so it starts at the Integer default of zero, as it does in
    ''' every other load class here.
    ''' </summary>
    Public Class ClsPointLoad
        Public LoadCase As Integer
        Public NodeNo As Integer = 0
        Public Fx As Double = 0.0    'X方向荷重
        Public Fy As Double = 0.0    'Y方向荷重
        Public Mz As Double = 0.0    'モーメント
    End Class

    Public Class ClsElemLoad
        Public LoadCase As Integer
        Public ElemNo As Integer = 0
        Public Eload As Double = 0.0   '荷重値 (分布:kN/m2、等分布:kN/m、集中kN)
        Public LoadType As Integer = 0  '0:等分布，1:分布、2:集中荷重
        Public Ly As Double = 0.0     'オフセット
        ''' <summary>
        ''' K starts at 1.0 rather than zero, so a record whose K is never set still carries a
        ''' factor of one.
        ''' </summary>
        Public K As Double = 1.0      '風荷重の係数
        Public Mg As Double = 0.0     'グルーピング
    End Class

    Public Class ClsCMQLoad
        Public LoadCase As Integer
        Public ElemNo As Integer = 0
        Public Ci As Double = 0.0    '反時計回りモーメント
        Public Mo As Double = 0.0    '中間荷重モーメント
        Public Cj As Double = 0.0    '反時計回りモーメント
        ''' <summary>
        ''' Qi and Qj start at 1.0, not zero, so a record built without setting them holds nonzero
        ''' shear values.
        ''' </summary>
        Public Qi As Double = 1.0    'せん断力
        Public Qj As Double = 1.0    'せん断力
        Public Mg As Double = 0.0    'グルーピング
    End Class

    Public Class ClsTmpLoad
        Public LoadCase As Integer
        Public ElemNo As Integer = 0
        Public Y1 As Double = 0.0
        Public T1 As Double = 0.0
        Public T2 As Double = 0.0
        ''' <summary>
        ''' Alfa and T0 have nonzero defaults of 0.000012 and 20.0, which stay in place unless they
        ''' are overwritten.
        ''' </summary>
        Public Alfa As Double = 0.000012
        Public T0 As Double = 20.0
        Public J As Integer = 0
    End Class

    Public Class ClsDispLoad
        Public LoadCase As Integer
        Public NodeNo As Integer = 0
        Public Sx As Double = 0.0
        Public Sy As Double = 0.0
        Public Sth As Double = 0.0
    End Class

    Public Class ClsJointSpring
        Public NodeNo As Integer = 0
        Public Kx As Double = 0.0
        Public Ky As Double = 0.0
        Public Kth As Double = 0.0
    End Class

    Public Class ClsRigid
        Public NodeNo As Integer = 0
        Public RamdI As Double = 0.0
        Public RamdJ As Double = 0.0
    End Class

    Public Class ClsFrameBai
        Public X1 As Double = 0.0
        Public X2 As Double = 0.0     '比率
        Public Bai As Double = 0.0
    End Class

    Public Class ClsRigidFloorNode
        Public GroupNo As Integer = 0
        ''' <summary>
        ''' Each group creates its own list, so a new group starts empty and node numbers added to
        ''' one group never show up in another.
        ''' </summary>
        Public NodeNo As New List(Of Integer)
    End Class

    ''' <summary>
    ''' Every list is created with the object, so a new instance has empty lists rather than
    ''' Nothing, while Title and SubTitle start as Nothing.
    ''' </summary>
    Public Class ClsSafranInputData
        Public Title As String
        Public SubTitle As String
        Public AnaType As Integer
        Public InclinedRoller As Integer
        Public MaxLoadNum As Integer
        Public PrintOut As Integer
        Public InputUnit As Integer
        Public OutputUnit As Integer
        Public Gfactor As Double
        Public AnaOutputUnit As Integer
        Public Node As New List(Of ClsNode)
        Public Elem As New List(Of ClsElem)
        Public Sect As New List(Of ClsSect)
        Public Pload As New List(Of ClsPointLoad)
        Public Eload As New List(Of ClsElemLoad)
        Public CMQload As New List(Of ClsCMQLoad)
        Public Tmpload As New List(Of ClsTmpLoad)
        Public Dispload As New List(Of ClsDispLoad)
        Public Spring As New List(Of ClsJointSpring)
        Public Rigid As New List(Of ClsRigid)
        Public FrameBai As New List(Of ClsFrameBai)
        Public RigidFloorNode As New List(Of ClsRigidFloorNode)
    End Class

End Class
