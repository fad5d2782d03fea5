' Holds drawing options and size counts set from a form, and fills indexed line-segment arrays:
' OrgnLine in this object, and the road and Hassan arrays kept in Hairetsu, outside this object.
' Each Boundary Sub rebuilds its arrays from the matching count property, so the count must be set
' first and the Boundary Sub must run before the matching DnLine or Add call writes one segment at
' a given index. Running a Boundary Sub again replaces its arrays, so segments already written are
' lost. LayerSep and OrgnBrk split space-separated text into 16 and 5 parts.
Partial Public Class TextWork
    Public Property bMinashiLine As Boolean = False  'フォームから来た変数
    Public Property bMinashiName As Boolean = False  'フォームから来た変数
    Public Property bRoadWideWrite As Boolean = False  'フォームから来た変数
    Public Property bRoadCntrWrite As Boolean = False  'フォームから来た変数
    Public Property bRikauDstncWrite As Boolean = False  'フォームから来た変数
    Public Property bRikauLineWrite As Boolean = False  'フォームから来た変数
    Public Property bKyoukaiName As Boolean = False  'フォームから来た変数
    Public Property bSiteSumWrite As Boolean = False  'フォームから来た変数
    Public Property bSitePntWrite As Boolean = False  'フォームから来た変数
    ''' <summary>
    ''' Highest index of OrgnLine; LineBoundary gives it LineNum + 1 entries, so 0 still leaves one
    ''' entry.
    ''' </summary>
    Public Property LineNum As Integer  'フォームから来た変数
    ''' <summary>
    ''' Highest road index; RoadWBoundary sizes one opposite line and two wide lines per index from
    ''' it.
    ''' </summary>
    Public Property RoadWNum As Integer  'フォームから来た変数
    ''' <summary>
    ''' Highest index of the three MM/M5/M10 arrays built by HassanBoundary.
    ''' </summary>
    Public Property THassan As Integer
    ''' <summary>
    ''' Highest index of the six L/R arrays built by HassanLRBoundary, each entry holding
    ''' THassanPtch + 1 segments.
    ''' </summary>
    Public Property THassanLR As Integer
    Public Property THassanPtch As Integer
    Public Property HouikakuFlg As Integer
    Public Property HeisaFlg As Integer
    Public Property EnshowFlg As Integer
    Public Property SetbackFlg As Integer
    Public Property KinrinFlg As Integer
    Dim frmDialog14 As New Form14
    Dim iLyrNm(15) As Double
    Dim sCW(9), sCH(9) As String
    Dim iCngScale As Double
    ''' <summary>
    ''' Nothing until LineBoundary runs, so DnLine fails if called before it.
    ''' </summary>
    Dim OrgnLine() As Line

    Sub LineBoundary()
        ' ReDim without Preserve makes a new array, so segments already stored by DnLine are lost.
        ReDim OrgnLine(LineNum)
    End Sub
    ''' <summary>
    ''' Stores one segment at index i of OrgnLine; i must be from 0 to LineNum, or the array access
    ''' throws.
    ''' </summary>
    Sub DnLine(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double,
              ByVal Y2 As Double, ByVal i As Integer)

        OrgnLine(i).stPoint.ptX = X1
        OrgnLine(i).stPoint.ptY = Y1
        OrgnLine(i).enPoint.ptX = X2
        OrgnLine(i).enPoint.ptY = Y2
    End Sub

    ''' <summary>
    ''' Splits the string at 16 spaces into 16 parts, starting the search at index 2, so any text
    ''' before the first space found is not returned. Example: "AB 1 2 … 16" with 16 single spaces
    ''' gives "1" through "16". Adjacent spaces give an empty part.
    ''' </summary>
    Public Function LayerSep(sLayerScale As String) As String()
        '
        '　内部変数　　nIndex()　　各スペース位置 String()   各線種における寸法値を文字配列で
        '
        '------------------------------------------------------------------------------------
        Dim nIndex(15) As Integer
        Dim sLayerScaleN(15) As String
        Dim nLp As Integer
        nLp = 0
        ' A missing space gives -1 here, so the next search starts at 0 again and the part lengths
        ' below become negative, which makes Substring throw. A string shorter than two characters
        ' makes IndexOf throw.
        nIndex(0) = sLayerScale.IndexOf(" ", 2)      '先頭２文字を除外してスペース位置を得る

        For nLp = 1 To 15
            nIndex(nLp) = sLayerScale.IndexOf(" ", (nIndex(nLp - 1) + 1))    '次のスペース位置を得る
        Next nLp
        For nLp = 0 To 14
            ' The length is the gap between two spaces minus one, so the separating spaces are not
            ' part of any element.
            sLayerScaleN(nLp) = sLayerScale.Substring((nIndex(nLp) + 1), (nIndex(nLp + 1) - nIndex(nLp) - 1))  '各寸法線の寸法値部分を抽出
        Next nLp
        nLp = 15
        ' Like parts 0 to 14, the last part starts after its space; it runs to the end of the
        ' string.
        sLayerScaleN(nLp) = sLayerScale.Substring(nIndex(nLp) + 1)
        LayerSep = sLayerScaleN

    End Function


    ''' <summary>
    ''' Cuts Org at its first four spaces into five parts. InStr positions are 1-based, so Left and
    ''' Mid keep each space at the end of its part. Example: "A B C D E" gives spaces at 2, 4, 6, 8
    ''' and parts "A ", "B ", "C ", "D ", "E".
    ''' </summary>
    Public Function OrgnBrk(Org As String) As String()        'Mid/Left/Right/Instr関数の練習用名称
        '
        '引数　Org 
        '　　　　元文字列[テキスト]
        '内部変数　iIndx()  各スペース位置
        '　　　　  o_Num    文字列の長さ
        '返値　　　OrgnBrk
        '　　　　  各セル内容を配列として返す
        '-------------------------------------------------------------------------------
        Dim iIndx(3) As Integer        'スペース位置記録用
        Dim o_Num As Integer           '文字列のすうじ
        Dim lp_Num As Integer          'strOrgnOut()ループ用
        Dim strOrgnOut(4) As String '返り値　element( 4)

        o_Num = Len(Org)                    '引数の文字列の長さをo_numへ

        lp_Num = 0
        ' InStr returns 0 when no space is found. The next search then restarts at position 1, so
        ' with one to three spaces a later Mid gets a negative length and throws. With no spaces,
        ' parts 0 to 3 are empty and part 4 is the whole string.
        iIndx(lp_Num) = InStr(1, Org, " ") '１文字目からスペースまで
        For lp_Num = 1 To 3                 '残り２スペースの位置及びタイトル末尾　計３コ

            iIndx(lp_Num) = InStr(iIndx(lp_Num - 1) + 1, Org, " ")
        Next lp_Num

        lp_Num = 0
        strOrgnOut(lp_Num) = Left(Org, iIndx(lp_Num))
        For lp_Num = 1 To 3
            strOrgnOut(lp_Num) = Mid(Org, iIndx(lp_Num - 1) + 1, (iIndx(lp_Num) - iIndx(lp_Num - 1)))
        Next lp_Num

        lp_Num = 4
        ' Takes the length minus the fourth space position; for "A B C D E" that is 9 - 8 = 1
        ' character.
        strOrgnOut(lp_Num) = Right(Org, (o_Num - iIndx(lp_Num - 1)))   '最後のスペースから末尾まで（タイトルの末尾以降）

        Return strOrgnOut                               '四個一組と真名All
    End Function

    ''' <summary>
    ''' The wide-line array needs two entries per road index. For RoadWNum = 3, stRoadOppLine gets
    ''' indices 0–3 and stRoadWideLine gets 0–7.
    ''' </summary>
    Sub RoadWBoundary()
        ReDim Hairetsu.stRoadOppLine(RoadWNum)
        ReDim Hairetsu.stRoadWideLine(RoadWNum * 2 + 1)
    End Sub

    ''' <summary>
    ''' Each entry of the three arrays gets a two-segment stLine, which the matching AddHassan Sub
    ''' fills at indices 0 and 1.
    ''' </summary>
    Sub HassanBoundary()
        ReDim Hairetsu.stNewHassanMM(THassan)
        ReDim Hairetsu.stNewHassanM5(THassan)
        ReDim Hairetsu.stNewHassanM10(THassan)
        ' The loop bound comes from stNewHassanMM alone; this works because all three arrays were
        ' just sized from THassan.
        For i As Integer = 0 To UBound(Hairetsu.stNewHassanMM, 1)
            ReDim Hairetsu.stNewHassanMM(i).stLine(1)
            ReDim Hairetsu.stNewHassanM5(i).stLine(1)
            ReDim Hairetsu.stNewHassanM10(i).stLine(1)
        Next i
    End Sub

    ''' <summary>
    ''' Gives all six arrays THassanLR + 1 entries, each with stCarv indices 0 to THassanPtch, to be
    ''' filled one segment at a time by the AddHassanL/R Subs.
    ''' </summary>
    Sub HassanLRBoundary()
        ReDim Hairetsu.stNewHassanLM(THassanLR)
        ReDim Hairetsu.stNewHassanRM(THassanLR)
        ReDim Hairetsu.stNewHassanL5(THassanLR)
        ReDim Hairetsu.stNewHassanR5(THassanLR)
        ReDim Hairetsu.stNewHassanL10(THassanLR)
        ReDim Hairetsu.stNewHassanR10(THassanLR)
        For i As Integer = 0 To UBound(Hairetsu.stNewHassanLM, 1)
            ReDim Hairetsu.stNewHassanLM(i).stCarv(THassanPtch)
            ReDim Hairetsu.stNewHassanRM(i).stCarv(THassanPtch)
            ReDim Hairetsu.stNewHassanL5(i).stCarv(THassanPtch)
            ReDim Hairetsu.stNewHassanR5(i).stCarv(THassanPtch)
            ReDim Hairetsu.stNewHassanL10(i).stCarv(THassanPtch)
            ReDim Hairetsu.stNewHassanR10(i).stCarv(THassanPtch)
        Next i
    End Sub

    ''' <summary>
    ''' Point 1 to point 2 is stored as the opposite line at i. The wide lines at 2i and 2i + 1 run
    ''' from points 3 and 4 to points 1 and 2. For i = 3 they are entries 6 and 7. RoadWBoundary
    ''' must have run with RoadWNum of at least i.
    ''' </summary>
    Sub AddRoadW(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                 ByVal X3 As Double, ByVal Y3 As Double, ByVal X4 As Double, ByVal Y4 As Double, ByVal i As Integer)

        Hairetsu.stRoadOppLine(i).stPoint.ptX = X1
        Hairetsu.stRoadOppLine(i).stPoint.ptY = Y1
        Hairetsu.stRoadOppLine(i).enPoint.ptX = X2
        Hairetsu.stRoadOppLine(i).enPoint.ptY = Y2
        Hairetsu.stRoadWideLine(i * 2).stPoint.ptX = X3
        Hairetsu.stRoadWideLine(i * 2).stPoint.ptY = Y3
        Hairetsu.stRoadWideLine(i * 2).enPoint.ptX = X1
        Hairetsu.stRoadWideLine(i * 2).enPoint.ptY = Y1
        Hairetsu.stRoadWideLine(i * 2 + 1).stPoint.ptX = X4
        Hairetsu.stRoadWideLine(i * 2 + 1).stPoint.ptY = Y4
        Hairetsu.stRoadWideLine(i * 2 + 1).enPoint.ptX = X2
        Hairetsu.stRoadWideLine(i * 2 + 1).enPoint.ptY = Y2
    End Sub

    ''' <summary>
    ''' Writes both segments of entry i, points 1 to 2 as stLine(0) and points 3 to 4 as stLine(1).
    ''' HassanBoundary must have run first, or stLine is not allocated.
    ''' </summary>
    Sub AddHassanMM(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                    ByVal X3 As Double, ByVal Y3 As Double, ByVal X4 As Double, ByVal Y4 As Double, ByVal i As Integer)

        Hairetsu.stNewHassanMM(i).stLine(0).stPoint.ptX = X1
        Hairetsu.stNewHassanMM(i).stLine(0).stPoint.ptY = Y1
        Hairetsu.stNewHassanMM(i).stLine(0).enPoint.ptX = X2
        Hairetsu.stNewHassanMM(i).stLine(0).enPoint.ptY = Y2
        Hairetsu.stNewHassanMM(i).stLine(1).stPoint.ptX = X3
        Hairetsu.stNewHassanMM(i).stLine(1).stPoint.ptY = Y3
        Hairetsu.stNewHassanMM(i).stLine(1).enPoint.ptX = X4
        Hairetsu.stNewHassanMM(i).stLine(1).enPoint.ptY = Y4
    End Sub

    ''' <summary>
    ''' Same layout as AddHassanMM, writing into stNewHassanM5.
    ''' </summary>
    Sub AddHassanM5(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                    ByVal X3 As Double, ByVal Y3 As Double, ByVal X4 As Double, ByVal Y4 As Double, ByVal i As Integer)

        Hairetsu.stNewHassanM5(i).stLine(0).stPoint.ptX = X1
        Hairetsu.stNewHassanM5(i).stLine(0).stPoint.ptY = Y1
        Hairetsu.stNewHassanM5(i).stLine(0).enPoint.ptX = X2
        Hairetsu.stNewHassanM5(i).stLine(0).enPoint.ptY = Y2
        Hairetsu.stNewHassanM5(i).stLine(1).stPoint.ptX = X3
        Hairetsu.stNewHassanM5(i).stLine(1).stPoint.ptY = Y3
        Hairetsu.stNewHassanM5(i).stLine(1).enPoint.ptX = X4
        Hairetsu.stNewHassanM5(i).stLine(1).enPoint.ptY = Y4
    End Sub

    ''' <summary>
    ''' Same layout as AddHassanMM, writing into stNewHassanM10.
    ''' </summary>
    Sub AddHassanM10(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                     ByVal X3 As Double, ByVal Y3 As Double, ByVal X4 As Double, ByVal Y4 As Double, ByVal i As Integer)

        Hairetsu.stNewHassanM10(i).stLine(0).stPoint.ptX = X1
        Hairetsu.stNewHassanM10(i).stLine(0).stPoint.ptY = Y1
        Hairetsu.stNewHassanM10(i).stLine(0).enPoint.ptX = X2
        Hairetsu.stNewHassanM10(i).stLine(0).enPoint.ptY = Y2
        Hairetsu.stNewHassanM10(i).stLine(1).stPoint.ptX = X3
        Hairetsu.stNewHassanM10(i).stLine(1).stPoint.ptY = Y3
        Hairetsu.stNewHassanM10(i).stLine(1).enPoint.ptX = X4
        Hairetsu.stNewHassanM10(i).stLine(1).enPoint.ptY = Y4
    End Sub

    ''' <summary>
    ''' Writes segment j of entry i. Valid ranges are 0 to THassanLR for i and 0 to THassanPtch for
    ''' j, as sized by HassanLRBoundary. The L5, R5, L10, R10 and RM Subs follow the same rule.
    ''' </summary>
    Sub AddHassanLM(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                    ByVal i As Integer, ByVal j As Integer)

        Hairetsu.stNewHassanLM(i).stCarv(j).stPoint.ptX = X1
        Hairetsu.stNewHassanLM(i).stCarv(j).stPoint.ptY = Y1
        Hairetsu.stNewHassanLM(i).stCarv(j).enPoint.ptX = X2
        Hairetsu.stNewHassanLM(i).stCarv(j).enPoint.ptY = Y2
    End Sub

    Sub AddHassanRM(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                    ByVal i As Integer, ByVal j As Integer)

        Hairetsu.stNewHassanRM(i).stCarv(j).stPoint.ptX = X1
        Hairetsu.stNewHassanRM(i).stCarv(j).stPoint.ptY = Y1
        Hairetsu.stNewHassanRM(i).stCarv(j).enPoint.ptX = X2
        Hairetsu.stNewHassanRM(i).stCarv(j).enPoint.ptY = Y2
    End Sub

    Sub AddHassanL5(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                    ByVal i As Integer, ByVal j As Integer)

        Hairetsu.stNewHassanL5(i).stCarv(j).stPoint.ptX = X1
        Hairetsu.stNewHassanL5(i).stCarv(j).stPoint.ptY = Y1
        Hairetsu.stNewHassanL5(i).stCarv(j).enPoint.ptX = X2
        Hairetsu.stNewHassanL5(i).stCarv(j).enPoint.ptY = Y2
    End Sub

    Sub AddHassanR5(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                    ByVal i As Integer, ByVal j As Integer)

        Hairetsu.stNewHassanR5(i).stCarv(j).stPoint.ptX = X1
        Hairetsu.stNewHassanR5(i).stCarv(j).stPoint.ptY = Y1
        Hairetsu.stNewHassanR5(i).stCarv(j).enPoint.ptX = X2
        Hairetsu.stNewHassanR5(i).stCarv(j).enPoint.ptY = Y2
    End Sub

    Sub AddHassanL10(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                     ByVal i As Integer, ByVal j As Integer)

        Hairetsu.stNewHassanL10(i).stCarv(j).stPoint.ptX = X1
        Hairetsu.stNewHassanL10(i).stCarv(j).stPoint.ptY = Y1
        Hairetsu.stNewHassanL10(i).stCarv(j).enPoint.ptX = X2
        Hairetsu.stNewHassanL10(i).stCarv(j).enPoint.ptY = Y2
    End Sub

    Sub AddHassanR10(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double,
                     ByVal i As Integer, ByVal j As Integer)

        Hairetsu.stNewHassanR10(i).stCarv(j).stPoint.ptX = X1
        Hairetsu.stNewHassanR10(i).stCarv(j).stPoint.ptY = Y1
        Hairetsu.stNewHassanR10(i).stCarv(j).enPoint.ptX = X2
        Hairetsu.stNewHassanR10(i).stCarv(j).enPoint.ptY = Y2
    End Sub

    ''' <summary>
    ''' Overwrites both endpoints of entry i in stRoadCntr. No Sub in this class sizes stRoadCntr,
    ''' so i must already be within its bounds.
    ''' </summary>
    Sub stRoadCntrOkikae(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double,
                         ByVal Y2 As Double, ByVal i As Integer)

        Hairetsu.stRoadCntr(i).stPoint.ptX = X1
        Hairetsu.stRoadCntr(i).stPoint.ptY = Y1
        Hairetsu.stRoadCntr(i).enPoint.ptX = X2
        Hairetsu.stRoadCntr(i).enPoint.ptY = Y2
    End Sub

End Class
