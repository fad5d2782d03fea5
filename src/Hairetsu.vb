''' <summary>
''' Shared program-wide state and data types for the whole program, as a Module, so every Public
''' member is reachable unqualified from any file, as ChckWork does with MyCal, Line and SetBckDst.
''' It holds one Calculation2D instance for 2D geometry, value-type structures for points, segments
''' and derived shapes, enums, file paths computed once at module initialization, and many arrays of
''' Line and Point. The array fields start as Nothing and are usable only after some code assigns or
''' ReDims them. All of this is global state, so a value set by one routine is what every later
''' reader sees, which makes the order in which routines run matter.
''' </summary>
Public Module Hairetsu

    ''' <summary>
    ''' This single Calculation2D is created when the module initializes, and ChckWork routes its
    ''' merge, offset, intersection and crossing tests through it.
    ''' </summary>
    Public MyCal As New ClassLibraryThings.Calculation2D

    ''' <summary>
    ''' Structure fields declared with Dim are Public, so code can assign one coordinate inside an
    ''' array element in place, as ChckLine does with stChckLine(j).stPoint.ptX.
    ''' </summary>
    Public Structure Point

        Dim ptX As Double
        Dim ptY As Double

    End Structure

    ''' <summary>
    ''' Holds the same two endpoints as Line plus an angle, and stPoly holds these.
    ''' </summary>
    Public Structure Polygon

        Dim stPoint As Point
        Dim enPoint As Point
        Dim inAngle As Double

    End Structure

    Public Structure Vector

        Dim X As Double
        Dim Y As Double

    End Structure

    ''' <summary>
    ''' ChckWork reads an array of these as a closed outline in order, and AreaCal uses only their
    ''' start points. A Line with all four coordinates 0, which is also the default of a new
    ''' element, counts as an empty slot when ChckLine trims its offset outline.
    ''' </summary>
    Public Structure Line

        Dim stPoint As Point
        Dim enPoint As Point

    End Structure

    ''' <summary>
    ''' All three points are held by value inside each element of stTriAngle and stTriAngleSum.
    ''' </summary>
    Public Structure Triangle

        Dim TopPnt As Point
        Dim BasePntA As Point
        Dim BasePntB As Point

    End Structure

    Public Structure Address

        Dim V As Integer
        Dim H As Integer

    End Structure

    ''' <summary>
    ''' Both flags default to False, so newly ReDim'd entries of stEdgBrdr3 and stEdgBrdr5 start
    ''' with neither end marked.
    ''' </summary>
    Public Structure EdgeBorder

        Dim StrPnt As Boolean
        Dim EndPnt As Boolean

    End Structure

    ''' <summary>
    ''' Values start at 1, so a BorderType variable that was never assigned holds 0, which matches
    ''' no member.
    ''' </summary>
    Public Enum BorderType

        PROPER = 1
        ROAD = 2
        TAPER = 3

    End Enum

    ''' <summary>
    ''' Also numbered from 1. RoadType's EdgTypeSt and EdgTypeEn are plain Integer fields, so they
    ''' accept values outside this list.
    ''' </summary>
    Public Enum RoadEdgeType

        OPEN = 1
        CLOSE = 2
        CONECT = 3
        FUKURO = 4

    End Enum

    ''' <summary>
    ''' Every member is a value type, so assigning one RoadType to another copies its points and
    ''' lines, and later edits to either do not reach the other.
    ''' </summary>
    Public Structure RoadType

        Dim iBrdNum As Integer
        Dim iBrdLapNum As Integer
        Dim StPoint As Point
        Dim EnPoint As Point
        Dim StRdEg As Line
        Dim EnRdEg As Line
        Dim EdgTypeSt As Integer
        Dim EdgTypeEn As Integer

    End Structure

    ''' <summary>
    ''' stHkgSum is an array and therefore a reference, so copies of a HkgEchHour share one
    ''' two-dimensional array; it stays Nothing until allocated.
    ''' </summary>
    Public Structure HkgEchHour

        Dim cnt_i As Integer
        Dim cnt_j As Integer
        Dim stHkgSum(,) As Line

    End Structure

    Public Structure TjknMtrx

        Dim Pstn As Point
        Dim Hour As Integer
        Dim Yout As Integer

    End Structure

    ''' <summary>
    ''' stCarv is Nothing in each new element, and copies of the structure share the same array.
    ''' </summary>
    Public Structure stHassanL

        Dim stCarv() As Line

    End Structure

    ''' <summary>
    ''' stLine is a shared array reference, while stOrigin and stRoad are copied by value with the
    ''' structure.
    ''' </summary>
    Public Structure stHassanM

        Dim stLine() As Line
        Dim stOrigin As Line
        Dim stRoad As Line

    End Structure

    ''' <summary>
    ''' Has the same layout as stHassanL but is a distinct type, so arrays of one cannot be assigned
    ''' to arrays of the other.
    ''' </summary>
    Public Structure stHassanR

        Dim stCarv() As Line

    End Structure

    ''' <summary>
    ''' Numbered from 0, so a variable that was never assigned holds SEP60.
    ''' </summary>
    Public Enum HIKAGE_SPRTN

        SEP60 = 0
        SEP30 = 1

    End Enum

    ''' <summary>
    ''' Numbered from 0, so the default value is TOUJI.
    ''' </summary>
    Public Enum PERIOD

        TOUJI = 0
        GESHI = 1
        SYUNSYU = 2

    End Enum

    'DXFファイル配列関係
    Public sArrayD() As String
    ''' <summary>
    ''' These string arrays start as Nothing; UBound or indexing on one before it is assigned
    ''' throws.
    ''' </summary>
    Public sArrayD2() As String
    Public sArrayD3() As String
    Public sArrayD4() As String
    Public sArrayD5() As String
    Public sArrayD6() As String
    Public sArrayD7() As String
    Public sArrayD8() As String
    Public sArrayD9() As String
    Public sArrayD10() As String
    Public sArrayJ() As String
    Public sArrayL() As String
    Public sArrayF() As String
    Public sArrayI() As String

    'JWC-DATAファイルパス関係
    Public sFilePathJ As String = System.IO.Directory.GetCurrentDirectory() & "\jwc_temp.txt"      'ＪＷＣファイルパス
    ''' <summary>
    ''' Each path joins the current directory with a file name at module initialization, so a later
    ''' change of the current directory does not update it.
    ''' </summary>
    Public sFilePathD As String = System.IO.Directory.GetCurrentDirectory() & "\DATA.ini"           'ＪＷＣファイルパス
    Public sFilePathD2 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA2.ini"         'ＪＷＣファイルパス
    Public sFilePathD3 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA3.ini"         'ＪＷＣファイルパス
    Public sFilePathD4 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA4.ini"         'ＪＷＣファイルパス
    Public sFilePathD5 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA5.ini"         'ＪＷＣファイルパス
    Public sFilePathD6 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA6.ini"         'ＪＷＣファイルパス
    Public sFilePathD7 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA7.ini"         'ＪＷＣファイルパス
    Public sFilePathD8 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA8.ini"         'ＪＷＣファイルパス
    Public sFilePathD9 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA9.ini"         'ＪＷＣファイルパス
    Public sFilePathD10 As String = System.IO.Directory.GetCurrentDirectory() & "\DATA10.ini"       'ＪＷＣファイルパス


    'Initialize用（最終パス非公開で管理）
    Public sFilePathI As String = System.IO.Directory.GetCurrentDirectory() & "\Initialize.ini"
    ''' <summary>
    ''' These are computed once at module initialization, like the paths above.
    ''' </summary>
    Public sFilePathF As String = System.IO.Directory.GetCurrentDirectory() & "\Frequency.ini"
    Public sFilePathL As String = System.IO.Directory.GetCurrentDirectory() & "\LicenseKey.ini"

    'Ｇ線データ関係
    Public filename As String                                                   'Dxfファイルのフルネーム
    Public stTrNnth As Line                                                     '敷地南北トレース線
    Public stYoutoBrdr As Line                                                  '用途区分線
    Public TotalCnt As Integer = -1                                             '線分トータル数
    ''' <summary>
    ''' AreaCal and JdgPntInPoly take a parameter also named stLine, which hides this field inside
    ''' them, so they never read it.
    ''' </summary>
    Public stLine() As Line                                                     '線分配列
    Public stPolyline() As Point
    Public sLayerG As String                                                    '各種図形を書き込むレイヤー名
    Public sLayerY As String                                                    '各種図形を書き込むレイヤー名
    Public dHght(,) As Double                                                   'メッシュ座標格納用
    Public stVolPnt() As Point                                                  '接面座標
    Public stRoadPnt() As Point                                                 '基準道路幅員測定点格納用
    Public stCnfrmPnt(,) As Point                                               '道路幅員接面座標
    Public sCngLayerG As String                                                 '変換後のレイヤー名
    Public sCngLayerY As String
    Public iClsdVol() As Integer                                                '閉合ボリューム
    Public iLnType As Integer                                                   '線種名称数字
    Public iCngLnType As Integer                                                '変換先線種
    Public iLtType As Integer                                                   '線種大
    Public iCngLtType As Integer                                                '変換先大
    Public bLnTypeEach As Boolean                                               '線ごとに線種を変更する
    Public iTxtType As Integer                                                  '文字種類名称数字
    Public iCngTxtType As Integer                                               '変換先文字種類名称数字
    Public siTxtTypeH As Single                                                 '文字高さ倍率
    Public siTxtTypeW As Single                                                 '文字幅倍率
    Public siDotDm As Single
    ''' <summary>
    ''' Declared Double, so fractional values are kept.
    ''' </summary>
    Public iScale As Double                                                     '縮尺

    ''' <summary>
    ''' ChckLine passes this value as the offset distance for every edge, so it must be set before
    ''' ChckLine runs; if never set it is 0.
    ''' </summary>
    Public SetBckDst As Single                                                  '接面距離
    Public KinrinDst As Single                                                  '近隣接面距離(m)

    Public SetBckMode As Integer                                                '0=接面距離指定、1=接面距離率指定
    Public SetBckRate As Double                                                 '接面距離率
    Public StbckRptDst As Single                                                '接面点が重複した場合の判定距離
    Public bSetBckRpt As Boolean                                                '接面点が重複した場合切る

    Public OffSqr As Double                                                     '建物離れ(m)

    Public sTextH As Single                                                     '文字高さ

    Public bRoadMinashInt As Integer                                                     '道路の幅員を変更する
    Public OnlySiteFlg As Integer                                             '敷地のみ計算フラグ

    Public stPolylineRng() As Point
    Public stPlyPre() As Point

    Public iLine() As Line                                                      '敷地北西からの方向ベクトル作成２点間
    Public iLine2() As Line                                                     '２点を離す
    Public iLine3() As Line                                                     '離した線を中点で折る

    Public iLineE() As Line                                                     'E(敷地南)
    Public iLineM() As Line                                                     'M(敷地中)
    Public iNewLine() As Line                                                   'N(敷地北)

    Public sLine() As String                                                    'クリックで選択したレイヤーの取得

    Public iRoadLine() As Line                                                  '道路の方向の二つの線
    Public stRoadOppLine() As Line                                              '道路
    Public stRoadWideLine() As Line                                             '道路の幅を取得する為の線分
    Public dRoadWideW() As Double                                               '道路幅員配列
    Public dLoadWideS() As Double
    Public dLoadWide() As Double
    Public dLoadWideE() As Double
    Public dLoadWide2() As Integer
    Public dLoadWide3() As Integer
    Public dLoadWideM() As Integer
    Public sLoadWide() As String                                                ''道路幅員文字番号取得

    Public flgExcelOpen As Boolean
    Public lnLst() As Line

    Public stLineC() As Line                                                    '測定された施設建物線
    Public stLineC2() As Line                                                   '２点を離す
    Public stLineM() As Line                                                    '敷地中央からの距
    Public stLineE() As Line                                                    '敷地東からの距離
    Public stLine5() As Line
    Public stLine10() As Line
    Public stLineE3() As Line
    Public stLineE5() As Line
    Public stLineER3() As Line
    Public stLineER5() As Line

    Public stNewLine As Line
    Public stNewCLine() As Line
    Public stNewC2Line() As Line
    Public stNewC3Line() As Line

    Public stRoadCntr() As Line

    Public stPoly() As Polygon                                                  '多角形の各辺の変数の数

    ''' <summary>
    ''' These use the same element types as stHassanLM, stHassanRM and stHassanMM below, so whole
    ''' elements can be assigned between the matching arrays.
    ''' </summary>
    Public stNewHassanLM() As stHassanL                                         '高さ係数（北・東・西）
    Public stNewHassanRM() As stHassanR                                         '高さ係数（南）
    Public stNewHassanMM() As stHassanM                                         '高さ計数（中）

    '--------------------------------------------------
    Public stNewHassanL5() As stHassanL                                         '高さ係数（北・東・西）
    Public stNewHassanR5() As stHassanR                                         '高さ係数（南）
    Public stNewHassanM5() As stHassanM                                         '高さ計数（中）
    '--------------------------------------------------
    Public stNewHassanL10() As stHassanL                                         '高さ係数（北・東・西）
    Public stNewHassanR10() As stHassanR                                         '高さ係数（南）
    Public stNewHassanM10() As stHassanM                                         '高さ計数（中）
    '--------------------------------------------------

    Public kiseisen5() As Line
    Public kiseisen10() As Line

    Public Ensyousen3() As Line
    Public Ensyousen5() As Line
    Public Sikichi() As Line

    Public iLineMod() As Line

    Public iBorder() As Integer                                                 'Line境界(0=斜線配列[i] 0=建物線,1以上=道路方向1始まり)
    Public iBorderC() As Integer                                                'iBorder配列の項目数
    Public iBorderCP() As Integer                                               'iBorder配列の項目数
    Public iBorderCE() As Integer                                               'iBorder配列の項目数
    Public sBorderStr() As String                                               'iBorder配列の名前
    Public iLineGrp(,) As Integer                                               '建物線グループ

    Public stRoadType() As RoadType                                             '道路タイプ
    Public stRoadTypeC() As RoadType                                            '終点処理後の道路タイプ

    Public stHassanLM() As stHassanL                                          '高さ係数（北・東・西）
    Public stHassanRM() As stHassanR                                          '高さ係数（南）
    Public stHassanMM() As stHassanM                                          '高さ計数（中）
    '-------------------------------------
    Public stHassanL5() As stHassanL                                          '高さ係数（北・東・西）
    Public stHassanR5() As stHassanR                                          '高さ係数（南）
    Public stHassanM5() As stHassanM                                          '高さ計数（中）
    '-------------------------------------
    Public stHassanL10() As stHassanL                                          '高さ係数（北・東・西）
    Public stHassanR10() As stHassanR                                          '高さ係数（南）
    Public stHassanM10() As stHassanM                                          '高さ計数（中）

    Public stEdgBrdr3() As EdgeBorder
    Public stEdgBrdr5() As EdgeBorder

    Public stRotateL() As Line                                                  '敷地北線反時計周りに回転
    Public stRotateR() As Line                                                  '敷地北線時計周りに回転

    Public KeyRead As Integer                                                   '押されているキー

    Public RoadFlg As Boolean                                                   '道路選択されているか

    Public lnLstSum(,) As Line

    Public SqareSum() As Double                                                 '面積合計

    Public Kinrin() As Line

    Public lnLstTest() As Line

    Public SitePntR As Single                                                   '敷地内点生成半径

    Public stSumikir() As Line

    Public ClrStr As String                                                     '対象のレイヤー名を格納
    Public ClrFlg As Integer                                                    '色を塗る時用 0=ノーマル 1=第一種高度 2=第二種高度
    Public stPolylineOt() As Point
    Public stPolylineIn() As Point

    Public stRange1() As Point
    Public stRange2() As Point

    Public stTriAngle() As Triangle
    Public stTriAngleSum() As Triangle


    ''' <summary>
    ''' This shared total is separate from ChckLine's local sngAreaSum, and no routine in ChckWork
    ''' reads or writes it.
    ''' </summary>
    Public AreaSum As Double

End Module
