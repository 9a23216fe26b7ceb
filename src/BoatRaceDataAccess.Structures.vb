' Holds the nested value types that carry race card, schedule, live-odds and result data for a
' race, plus a process-wide adaptive throttle for HTTP fetches, a warm-up call and a sort helper
' for per-boat arrays. Each structure's array fields stay Nothing until its Initialize is called,
' and an outer Initialize does not initialize the elements it allocates. The throttle pairs a
' fixed semaphore of 8 slots with a soft limit `_target` that ConcurrencyOk raises after a run of
' successes and ConcurrencyNg lowers on each failure. Callers enter with ConcurrencyEnterAsync,
' report the outcome, and must call ConcurrencyLeave once per entry. GetSortShussohyo works on a
' shallow clone, fills the display-sort keys, then hands indices 1 and up to ShussohyoMergeSort.
Imports System.Net.Http
Imports System.Threading
Imports OpenQA.Selenium
Imports OpenQA.Selenium.PhantomJS
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports OpenQA.Selenium.Firefox
Imports OpenQA.Selenium.Support.UI
Imports AngleSharp.Html.Parser

Partial Public Class BoatRaceDataAccess
    Implements IDisposable

#Region "構造体"
    ''' <summary>
    ''' 出走表情報の構造体
    ''' </summary>
    Public Structure ShussoHyoStruct
        '９レース情報
        Public teiban As String               '艇番
        Public torokuBango As String          '登録番号
        Public senshuMei As String            '選手名(漢字)
        Public senshuMeiKana As String        '選手名(カナ)
        Public nenrei As String               '年齢、性別
        Public shusshin As String             '出身
        Public shibu As String                '支部
        Public shincho As String              '身長
        Public taijyu As String               '体重
        Public ketuekigta As String           '血液型
        Public kyubetsuZenZenki As String     '級別(前前期)
        Public kyubetsuZenki As String        '級別(前期)
        Public kyubetsu As String             '級別(現在)
        Public countF As Integer              'フライング数
        Public countL As Integer              '出遅れ数
        Public averageStart As Decimal        '平均スタートタイミング
        Public averageStartJyuni As Integer   '平均スタートタイミングの順位
        Public zenkokuShoritsu As Decimal     '全国勝率
        Public zenkokuShoritsuJyuni As Integer '全国勝率の順位
        Public zenkoku2ritsu As Decimal       '全国2連対率
        Public zenkoku2ritsuJyuni As Integer  '全国2連対率の順位
        Public zenkoku3ritsu As Decimal       '全国3連対率
        Public zenkoku3ritsuJyuni As Integer  '全国3連対率の順位
        Public tochiShoritsu As Decimal       '当地勝率
        Public tochiShoritsuJyuni As Integer  '当地勝率の順位
        Public tochi2ritsu As Decimal         '当地2連対率
        Public tochi2ritsuJyuni As Integer    '当地2連対率の順位
        Public tochi3ritsu As Decimal         '当地3連対率
        Public tochi3ritsuJyuni As Integer    '当地3連対率の順位
        Public motorbango As String           'モーター番号
        Public motor2ritsu As Decimal         'モーター2連対率
        Public motor2ritsuJyuni As Integer    'モーター2連対率の順位
        Public motor3ritsu As Decimal         'モーター3連対率
        Public motor3ritsuJyuni As Integer    'モーター3連対率の順位
        Public boatbango As String            'ボート番号
        Public boat2ritsu As Decimal          'ボート2連対率
        Public boat2ritsuJyuni As Integer     'ボート2連対率の順位
        Public boat3ritsu As Decimal          'ボート3連対率
        Public boat3ritsuJyuni As Integer     'ボート3連対率の順位
        ''' <summary>
        ''' VBFixedArray only declares the shape for VB file I/O and marshalling and does not
        ''' allocate anything. Initialize's ReDim gives bounds 0..7 by 0..2, so there are three
        ''' columns, one per meet named in the comment.
        ''' </summary>
        <VBFixedArray(7, 2)> Public seiseki(,) As String        '今節成績,前節成績,前々節成績
        Public hayami As String               '早見
        Public choseiJyuryo As String         '調整重量
        Public tilt As String                 'チルト調整(度)
        Public propeller As String            'プロペラ(種類)
        Public buhinkokan As String           '部品交換
        Public tenjiShinnyu As String         '展示進入
        Public tenjiStart As String           '展示スタート
        Public tenjiStartJyuni As Integer     '展示スタート順
        Public tenjiStartSort As Decimal      'ソート用
        Public tenjiTime As String            '展示タイム
        Public tenjiTimeJyuni As Integer      '展示タイム順
        Public tenjiTimeSort As Decimal       'ソート用
        Public tenjiShuKai As String          '一周
        Public tenjiShuKaiJyuni As Integer    '一周順位
        Public tenjiMawariashi As String      '回り足
        Public tenjiMawariashiJyuni As Integer '回り足順位
        Public tenjiChokusen As String        '直線
        Public tenjiChokusenJyuni As Integer  '直線順位
        '級別情報
        Public kibetsuKikanFrom As String     '期間From
        Public kibetsuKikanTo As String       '期間To
        Public kyubetsuSeni As String         '級別(選任)
        Public noryokushisuSeni As String     '能力指数(選任)
        Public shussoKaisu As Integer         '出走回数
        Public sex As Integer                 '性別   0：男 1：女
        Public yoseiki As String              '養成期
        Public noryokuShisu As Integer        '能力指数(現在)
        Public noryokuShisuJyuni As Integer   '能力指数(現在)順
        Public noryokuShisuZenki As Integer   '能力指数(前期)
        Public noryokuShisuZenkiJyuni As Integer  '能力指数(前期)順
        Public kibetsuStarttiming As Decimal  '平均スタートタイミング
        Public kibetsuStarttimingJyuni As Integer  '平均スタートタイミング順
        Public kibetsuZenkokuShoRitsu As Decimal  '全国勝率
        Public kibetsuZenkokuShoritsuJyuni As Integer  '全国勝率順
        Public kibetsuFukushoRitsu As Decimal     '複勝率
        Public kibetsu1chakuKaisu As Integer      '1着取得数
        Public kibetsu2chakuKaisu As Integer
        Public kibetsuShussoKaisu As Integer
        Public kibetsuYushutsuKaisu As Integer
        Public kibetsuYushoKaisu As Integer
        Public kibetsu1chakuRitsu As Decimal      '1着率
        Public kibetsu1chakuRitsuJyuni As Integer '1着率順位
        Public kibetsu2RenRitsu As Decimal        '2連対率
        Public kibetsu2RenRitsuJyuni As Integer   '2連対率順位
        Public kibetsu3RenRitsu As Decimal        '3連対率
        Public kibetsu3RenRitsuJyuni As Integer   '3連対率順位
        '進入別情報
        Public shinnyuBetsuShinnyuKaisu As Integer  '進入回数
        Public shinnyuBetsuFukushoRitsu As Decimal  '１～３着内率
        Public shinnyuBetsuStarttiming As Decimal   '平均スタートタイミング
        Public shinnyuBetsu1chakuKaisu As Integer   '1着回数
        Public shinnyuBetsu2chakuKaisu As Integer   '2着回数
        Public shinnyuBetsu3chakuKaisu As Integer   '3着回数
        Public shinnyuBetsu4chakuKaisu As Integer   '4着回数
        Public shinnyuBetsu5chakuKaisu As Integer   '5着回数
        Public shinnyuBetsu6chakuKaisu As Integer   '6着回数
        '平スタ別データ
        Public kibetsuSttApproach1chakuRitsu As Decimal
        Public kibetsuSttApproach1chakuRitsuJyuni As Integer
        Public kibetsuSttApproach2RenRitsu As Decimal
        Public kibetsuSttApproach2RenRitsuJyuni As Integer
        Public kibetsuSttApproach3RenRitsu As Decimal
        Public kibetsuSttApproach3RenRitsuJyuni As Integer
        'オッズ係数
        Public ninkiValue As Decimal
        Public ninkiValue1 As Decimal
        Public ninkiValue2 As Decimal
        Public ninkiValue3 As Decimal
        Public ninki1ValueOdds2RT As Decimal
        Public ninki2ValueOdds2RT As Decimal
        Public ninkiTValueOdds2RT As Decimal
        Public ninki1ValueOdds3RT As Decimal
        Public ninki2ValueOdds3RT As Decimal
        Public ninki3ValueOdds3RT As Decimal
        Public ninkiTValueOdds3RT As Decimal
        Public ninki1ValueOdds2RTJyuni As Integer
        Public ninki2ValueOdds2RTJyuni As Integer
        Public ninkiTValueOdds2RTJyuni As Integer
        Public ninki1ValueOdds3RTJyuni As Integer
        Public ninki2ValueOdds3RTJyuni As Integer
        Public ninki3ValueOdds3RTJyuni As Integer
        Public ninkiTValueOdds3RTJyuni As Integer
        '能力値 v2.0454　ADD
        Public noryokuChiA As Decimal
        Public noryokuChiAJyuni As Integer
        Public noryokuChiB As Decimal
        Public noryokuChiBJyuni As Integer
        Public noryokuChiC As Decimal
        Public noryokuChiCJyuni As Integer
        Public noryokuChiD As Decimal
        Public noryokuChiDJyuni As Integer
        '連対率３０　ADD
        Public seriesTokutenritsu As Decimal    '得点率
        Public seriesTokutenritsuJyuni As Integer    '得点率順
        Public series1Chakuritsu As Decimal     '１着率
        Public series1ChakuritsuJyuni As Integer     '１着率順
        Public series2Renritsu As Decimal       '２連対率
        Public series2RenritsuJyuni As Integer       '２連対率順
        Public series3Renritsu As Decimal       '３連対率
        Public series3RenritsuJyuni As Integer       '３連対率順
        Public seriesChaku1Count As Integer
        Public seriesChaku2Count As Integer
        Public seriesChaku3Count As Integer
        Public seriesChaku4Count As Integer
        Public seriesChaku5Count As Integer
        Public seriesChaku6Count As Integer
        Public seriesChakuFCount As Integer
        Public seriesChakuLCount As Integer
        Public seriesChakuSCount As Integer
        Public seriesChakuKCount As Integer
        'ビーナス指数　ADD
        Public venusShisu As Decimal            'ビーナス指数
        Public venusShisuJyuni As Integer            'ビーナス指数順
        '注目情報
        Public chumoku As String                '注目情報

        Public ninkiJyuni As Integer
        Public d2Jyuni As Integer
        Public r2Jyuni As Integer
        Public n2Jyuni As Integer
        Public d3Jyuni As Integer
        Public r3Jyuni As Integer
        Public odds1NinkiValue As Decimal   'オッズの人気度(単一、複数)
        Public odds2NinkiValue As Decimal
        Public odds3NinkiValue As Decimal
        Public odds4NinkiValue As Decimal
        Public odds5NinkiValue As Decimal
        Public odds6NinkiValue As Decimal
        Public odds7NinkiValue As Decimal
        Public totalNinkiValue As Decimal   '  4点型単一勝率*オッズの人気度(複数)
        Public odds1NinkiJyuni As Integer   'オッズの人気度(単一、複数)
        Public odds2NinkiJyuni As Integer
        Public odds3NinkiJyuni As Integer
        Public odds4NinkiJyuni As Integer
        Public odds5NinkiJyuni As Integer
        Public odds6NinkiJyuni As Integer
        Public odds7NinkiJyuni As Integer
        Public totalNinkiJyuni As Integer   '  4点型単一勝率*オッズの人気度(複数)


        Public mulConFitFlg As Integer          '複勝予想に使う連対率に当てはまるもの
        Public indexNumber As Integer           '予想に使うデータの順位
        Public mark As String                   '予想印
        ''' <summary>
        ''' After Initialize this holds four elements, indices 0 through 3.
        ''' </summary>
        <VBFixedArray(3)> Public originalIndex() As Decimal      '予想独自仕様の順位

        '結果
        Public kekkaShinnyu As String           '進入
        Public kekkaStart As String             'スタート
        Public kekkaSeiseki As String           '成績
        Public kekkaKimarite As String          '決まり手


        ''' <summary>
        ''' A new or default instance has seiseki and originalIndex set to Nothing until this runs.
        ''' Because ReDim has no Preserve, calling it again discards any values already stored.
        ''' </summary>
        Sub Initialize()
            ReDim Me.seiseki(7, 2)
            ReDim Me.originalIndex(3)
        End Sub

    End Structure

    ''' <summary>
    ''' レース情報の構造体
    ''' </summary>
    Public Structure RaceInfoStruct
        '出走表のレース情報
        Public raceNo As String                       'レース番号
        Public racePattern As String                  'レースパタン (1:前付け 2:後付け)
        Public raceName As String                     'レース名
        Public denwaShimekiri As String               '電話投票締め切り時間
        Public denwaShimekiriMoji As String           '電話投票締め切り時間の文字列
        Public shinnyuHoho As String                  '進入方法
        Public raceHonmeido As Integer                'レースの信頼度
        Public raceHonmeidoMoji As String             'レースの信頼度文字列
        ''' <summary>
        ''' Form is a reference type, so every copy of this structure points at the same form
        ''' object.
        ''' </summary>
        Public RaceBunsekiForm As Form
        Public autoSelect As Integer                  '自動選択
        Public autoSelect1 As Integer                 '自動選択
        Public autoSelect2 As Integer                 '自動選択
        Public autoSelect3 As Integer                 '自動選択
        Public autoSelect4 As Integer                 '自動選択
        Public autoSelect5 As Integer                 '自動選択
        Public rankNoryokuChiB As Integer             '能力値Bのランク
        ''' <summary>
        ''' After Initialize this holds seven elements, 0 through 6. GetSortShussohyo only touches
        ''' index 1 upward. The elements are default structures whose own arrays stay Nothing until
        ''' each one's Initialize is called.
        ''' </summary>
        <VBFixedArray(6)> Public shussoHyo() As ShussoHyoStruct         '出走表(艇ごと）

        ''' <summary>
        ''' This allocates only the outer array. It does not call ShussoHyoStruct.Initialize on the
        ''' elements.
        ''' </summary>
        Sub Initialize()
            ReDim Me.shussoHyo(6)           '艇
        End Sub

    End Structure

    ''' <summary>
    ''' 番組表情報の構造体
    ''' </summary>
    Public Structure BangumiHyoStruct
        Public autoSelect As Integer           '自動選択用
        Public kaijyoNo As String              '開催場No
        Public kaijyoName As String            '開催場名
        Public nichime As String               '何日目
        Public nichimeMoji As String           '何日目文字列
        Public saishubiFlg As String           '最終日
        Public grade As String                 'グレード
        Public gradeMoji As String             'グレード文字列
        Public title As String                 'タイトル
        ''' <summary>
        ''' After Initialize this holds thirteen RaceInfoStruct elements, 0 through 12. Their
        ''' shussoHyo arrays are still Nothing.
        ''' </summary>
        <VBFixedArray(12)> Public raceInfo() As RaceInfoStruct    'レース情報（レースごと）


        Sub Initialize()
            ReDim Me.raceInfo(12)           'レース
        End Sub

    End Structure

    ''' <summary>
    ''' 番組表BackerUp情報の構造体
    ''' </summary>
    Public Structure BangumiHyoStruct2
        Public kaijyoNo As String              '開催場No
        Public kaijyoName As String            '開催場名
        Public nichime As String               '何日目
        Public nichimeMoji As String           '何日目文字列
        Public saishubiFlg As String           '最終日
        Public grade As String                 'グレード
        Public gradeMoji As String             'グレード文字列
        Public title As String                 'タイトル

        'レース情報
        Public raceNo As String                       'レース番号
        Public racePattern As String                  'レースパタン (1:前付け 2:後付け)
        Public raceName As String                     'レース名
        Public denwaShimekiri As String               '電話投票締め切り時間
        Public denwaShimekiriDateTime As DateTime     '電話投票締め切り日時
        Public denwaShimekiriMoji As String           '電話投票締め切り時間の文字列
        Public shinnyuHoho As String                  '進入方法
        '結果情報(３連単、３連複)
        Public kekka3Kaime As String
        Public kekka3Haraimodoshi As String
        Public kekka3Ninki As String
        Public kekka6Kaime As String
        Public kekka6Haraimodoshi As String
        Public kekka6Ninki As String
        '返還
        Public henkanMoji As String
        '中止
        Public chushiFlg As String
        ''' <summary>
        ''' This is the same reference-sharing case as RaceInfoStruct.RaceBunsekiForm: copies share
        ''' one form.
        ''' </summary>
        Public RaceBunsekiForm As Form
        '出走表情報
        <VBFixedArray(6)> Public shussoHyo() As ShussoHyoStruct      '出走表(艇ごと）

        Sub Initialize()
            ReDim Me.shussoHyo(6)           '艇
        End Sub

    End Structure

    ''' <summary>
    ''' レース情報の構造体
    ''' </summary>
    Public Structure MBRaceInfoStruct
        Public kaisaibi As String
        Public kaijyoNo As String
        Public raceNo As String
        Public denwaShimekiri As String
        Public shussoTime As String
        Public oddsUpdateTime As String
        Public chushiFlg As String
        Public kakuteiFlg As String
        ''' <summary>
        ''' The hatsubai, fuseiritsu, tokubarai, kekka and odds groups each have exactly seven
        ''' members, numbered 1 to 7.
        ''' </summary>
        Public hatsubaiFlg1 As String
        Public hatsubaiFlg2 As String
        Public hatsubaiFlg3 As String
        Public hatsubaiFlg4 As String
        Public hatsubaiFlg5 As String
        Public hatsubaiFlg6 As String
        Public hatsubaiFlg7 As String
        Public fuseiritsuFlg1 As String
        Public fuseiritsuFlg2 As String
        Public fuseiritsuFlg3 As String
        Public fuseiritsuFlg4 As String
        Public fuseiritsuFlg5 As String
        Public fuseiritsuFlg6 As String
        Public fuseiritsuFlg7 As String
        Public tokubaraiFlg1 As String
        Public tokubaraiFlg2 As String
        Public tokubaraiFlg3 As String
        Public tokubaraiFlg4 As String
        Public tokubaraiFlg5 As String
        Public tokubaraiFlg6 As String
        Public tokubaraiFlg7 As String
        Public kekka1 As String
        Public kekka2 As String
        Public kekka3 As String
        Public kekka4 As String
        Public kekka5 As String
        Public kekka6 As String
        Public kekka7 As String
        Public henkan As String
        Public odds1 As String
        Public odds2 As String
        Public odds3 As String
        Public odds4 As String
        Public odds5 As String
        Public odds6 As String
        Public odds7 As String
        <VBFixedArray(6)> Public shussoHyo() As ShussoHyoStruct      '出走表(艇ごと）

        ''' <summary>
        ''' This gives seven ShussoHyoStruct elements, 0 through 6, each with uninitialized inner
        ''' arrays.
        ''' </summary>
        Sub Initialize()
            ReDim Me.shussoHyo(6)           '艇
        End Sub

    End Structure

    ''' <summary>
    ''' 出走表のレース情報(艇ごと)
    ''' </summary>
    Public Structure ShussohyoInfoStruct
        '９レース情報
        Public teiban As String                 '艇番
        Public torokuNo As String               '登録番号
        Public kyubetsu As String               '級別
        Public name As String                   '選手名
        Public shibu As String                  '支部
        Public shusshin As String               '出身
        Public nenrei As String                 '年齢,体重
        Public weight As Decimal                '体重
        Public choseiJyuryo As Decimal          '調整重量
        Public countF As Integer                'F
        Public countL As Integer                'L
        Public averageStart As Decimal          '平均ST
        Public zenkokuShoritsu As Decimal       '全国勝率
        Public zenkoku2ritsu As Decimal         '全国2連対率
        Public zenkoku3ritsu As Decimal         '全国3連対率
        Public tochiShoritsu As Decimal         '当地勝率
        Public tochi2ritsu As Decimal           '当地2連対率
        Public tochi3ritsu As Decimal           '当地3連対率
        Public motorNo As String                'モーターNo
        Public motor2ritsu As Decimal           'モーター2連対率
        Public motor3ritsu As Decimal           'モーター3連対率
        Public boatNo As String                 'ボートNo
        Public boat2ritsu As Decimal            'ボート2連対率
        Public boat3ritsu As Decimal            'ボート3連対率
        Public tenjiShinnyu As String           '展示進入
        Public tenjiStart As String             '展示スタート
        Public tenjiTime As String              '展示タイム
        Public tenjiShukai As String            '一周タイム
        Public tenjiMawariashi As String        '回り足
        Public tenjiChokusen As String          '直線タイム
        Public tilt As String                   'チルト角度
        Public propeller As String              'プロペラ
        Public buhinkokan As String             '部品交換
        '結果情報
        Public kekkaShinnyu As String           '進入
        Public kekkaStart As String             'スタート
        Public kekkaKimarite As String          '決まり手
        Public kekkaSeiseki As String           '成績
        '成績
        <VBFixedArray(7, 2)> Public seiseki(,) As String          '成績

        ''' <summary>
        ''' This gives seiseki bounds 0..7 by 0..2, the same shape as ShussoHyoStruct.seiseki.
        ''' </summary>
        Sub Initialize()
            ReDim Me.seiseki(7, 2)
        End Sub
    End Structure

    ''' <summary>
    ''' レース情報の構造体(直前情報)
    ''' </summary>
    Public Structure BoatRaceWebInfoStruct
        Public chushiFlg As Integer                 '中止フラグ   0以外の場合、中止
        Public torePages As Integer                 '１レース、複数ページに分かれている　　2023/10/01
        Public chokuzenInfo As ChokuzenInfoStruct   '直前情報
        Public oddsInfo As OddsInfoStruct           '最新オッズ情報
        Public computerizedPredictionInfo As ComputerizedPredictionInfoStruct   'コンピュータ予想
        Public kekkaInfo As KekkaInfoStruct         '結果情報
        ''' <summary>
        ''' After Initialize this holds seven elements. Their seiseki arrays remain Nothing because
        ''' Initialize does not run ShussohyoInfoStruct.Initialize on them.
        ''' </summary>
        <VBFixedArray(6)> Public shussohyoInfo() As ShussohyoInfoStruct   '出走表情報
        Sub Initialize()
            ReDim Me.shussohyoInfo(6)           'レース（艇）
        End Sub

    End Structure

#End Region

    '同時実行数の上限と、上げるまでに続ける成功の回数(上げられない間の待機ミリ秒にも使う)
    Private Const CONCURRENCY_MAX As Integer = 8
    Private Const CONCURRENCY_STEP_UP_OK As Integer = 20
    ''' <summary>
    ''' The semaphore is a hard cap of 8 that never changes. The adjustable limit is enforced
    ''' separately by comparing `_inFlight` with `_target` after a slot is taken.
    ''' </summary>
    Private Shared ReadOnly _sem As New SemaphoreSlim(CONCURRENCY_MAX, CONCURRENCY_MAX)
    ''' <summary>
    ''' Counts callers that hold a semaphore slot, including one that is briefly over the limit
    ''' before it backs out. It is only changed through Interlocked.
    ''' </summary>
    Private Shared _inFlight As Integer = 0
    ''' <summary>
    ''' The soft limit starts at 4. ConcurrencyOk and ConcurrencyNg keep it between 1 and
    ''' CONCURRENCY_MAX.
    ''' </summary>
    Private Shared _target As Integer = 4
    ''' <summary>
    ''' Counts consecutive successes. It resets on any failure and on each step up.
    ''' </summary>
    Private Shared _okCount As Integer = 0
    ''' <summary>
    ''' Guards `_okCount` and `_target` together so that a step up or step down reads and writes
    ''' both consistently.
    ''' </summary>
    Private Shared ReadOnly _concurrencyLock As New Object
    ''' <summary>
    ''' Each thread gets its own Random. Each is seeded from a fresh GUID hash, so instances created
    ''' at the same moment on different threads do not share a seed.
    ''' </summary>
    Private Shared ReadOnly _rand As New ThreadLocal(Of Random)(Function() New Random(Guid.NewGuid().GetHashCode()))
    ''' <summary>
    ''' The client is built on first use and then shared by all instances. Lazy's default
    ''' thread-safe mode ensures only one HttpClient is ever created.
    ''' </summary>
    Private Shared ReadOnly _client As New Lazy(Of HttpClient)(Function() New HttpClient())

    ''' <summary>同時実行数が変わったとき(新しい値と理由)</summary>
    Public Shared Event ConcurrencyChanged As ConcurrencyChangedEventHandler

    '共用の HttpClient
    Private Shared Function GetClient() As HttpClient
        Return _client.Value
    End Function

    '成功が CONCURRENCY_STEP_UP_OK 回続けば同時実行数を1つ上げる
    Private Shared Sub ConcurrencyOk()
        Dim now As Integer
        SyncLock _concurrencyLock
            _okCount += 1
            ' A Return inside SyncLock still releases the lock, and no event fires on this path.
            If _okCount < CONCURRENCY_STEP_UP_OK OrElse _target >= CONCURRENCY_MAX Then Return
            _okCount = 0
            _target += 1
            now = _target
        End SyncLock
        ' The event is raised after the lock is released, so handlers never run while holding
        ' `_concurrencyLock`. `now` is the value captured under the lock.
        RaiseEvent ConcurrencyChanged(now, "連続成功")
    End Sub

    '失敗したら同時実行数を1つ下げる(1まで)
    Private Shared Sub ConcurrencyNg(pRiyu As String)
        Dim now As Integer
        SyncLock _concurrencyLock
            _okCount = 0
            If _target <= 1 Then Return
            _target -= 1
            now = _target
        End SyncLock
        RaiseEvent ConcurrencyChanged(now, pRiyu)
    End Sub

    '取得が終わったら枠を返す
    Private Shared Sub ConcurrencyLeave()
        ' This must be called exactly once for each ConcurrencyEnterAsync that returned. An extra
        ' call would push `_inFlight` negative and release a slot that was never taken. The
        ' counter drops before the slot is freed, mirroring the order in which they were taken.
        Interlocked.Decrement(_inFlight)
        _sem.Release()
    End Sub

    '同時実行数を制御
    Private Shared Async Function ConcurrencyEnterAsync() As Task
        Do
            Await _sem.WaitAsync().ConfigureAwait(False)
            ' Leaving the loop means the caller now owns both a semaphore slot and an `_inFlight`
            ' increment, and must pair them with ConcurrencyLeave.
            If Interlocked.Increment(_inFlight) <= _target Then Exit Do
            Interlocked.Decrement(_inFlight)
            _sem.Release()
            ' Waits 20 ms, the same constant used for the step-up streak, so rejected callers poll
            ' instead of spinning.
            Await Task.Delay(CONCURRENCY_STEP_UP_OK).ConfigureAwait(False)
        Loop
    End Function

    ''' <summary>
    ''' キャッシュ確立
    ''' </summary>
    Public Async Function WarmUpAsync() As Task
        ' Nothing is fetched when BrowserFetch.Enabled is True. Otherwise both hosts are requested
        ' in parallel through the shared client.
        If BrowserFetch.Enabled = True Then Exit Function
        Dim t1 = WarmUpOneAsync("https://www.boatrace.jp/")
        Dim t2 = WarmUpOneAsync("https://www1.mbrace.or.jp/")
        Await Task.WhenAll(t1, t2)
    End Function

    ''' <summary>
    ''' Failures of any kind, including non-success status codes, are swallowed, so warm-up never
    ''' throws to its caller. These requests bypass the concurrency throttle.
    ''' </summary>
    Private Async Function WarmUpOneAsync(url As String) As Task
        Try
            Using req As New HttpRequestMessage(HttpMethod.Get, url)
                ' With ResponseHeadersRead the call completes once headers arrive. The body is
                ' never read, and disposing the response releases the connection.
                Using res = Await GetClient().SendAsync(req, HttpCompletionOption.ResponseHeadersRead)
                    res.EnsureSuccessStatusCode()
                End Using
            End Using
        Catch
        End Try
    End Function

    ''' <summary>
    ''' ソート
    ''' </summary>
    Public Function GetSortShussohyo(ByVal pSortKbn As Integer, ByVal pShussoHyo() As ShussoHyoStruct) As ShussoHyoStruct()
        Dim wShussoHyo() As ShussoHyoStruct
        Dim wTempShussoHyo() As ShussoHyoStruct
        Dim Loopcnt As Integer

        '展示Sort用
        wShussoHyo = pShussoHyo.Clone
        Try
            ' The merge sort needs a scratch buffer with the same bounds as the working array.
            ReDim wTempShussoHyo(UBound(wShussoHyo))
            '展示スタートのソート用文字変換
            If pSortKbn = 31 Then
                For Loopcnt = 1 To UBound(wShussoHyo)
                    ' tenjiShinnyu must be non-Nothing for every element from 1 upward, because
                    ' Trim is called on it. Boats with an empty or "K" entry, or a start of "-" or
                    ' "", get the sentinel 99.9 instead of a parsed value.
                    If wShussoHyo(Loopcnt).tenjiShinnyu.Trim <> "" AndAlso wShussoHyo(Loopcnt).tenjiShinnyu.Trim <> "K" AndAlso _
                       wShussoHyo(Loopcnt).tenjiStart <> "-" AndAlso _
                       wShussoHyo(Loopcnt).tenjiStart <> "" Then
                        '表示上はF.13、L.05などなのでFは-,Lは+
                        If Mid$(wShussoHyo(Loopcnt).tenjiStart, 1, 1) = "F" Then
                            ' Example: "F.13" loses its F, ".13" is parsed, and the result is
                            ' negated. "L.05" is parsed as-is, and any other value is parsed
                            ' directly.
                            wShussoHyo(Loopcnt).tenjiStartSort = -1 * TypeChangeCom.str2Dec(Replace$(wShussoHyo(Loopcnt).tenjiStart, "F", ""))
                        ElseIf Mid$(wShussoHyo(Loopcnt).tenjiStart, 1, 1) = "L" Then
                            wShussoHyo(Loopcnt).tenjiStartSort = TypeChangeCom.str2Dec(Replace$(wShussoHyo(Loopcnt).tenjiStart, "L", ""))
                        Else
                            wShussoHyo(Loopcnt).tenjiStartSort = TypeChangeCom.str2Dec(wShussoHyo(Loopcnt).tenjiStart)
                        End If
                    Else
                        wShussoHyo(Loopcnt).tenjiStartSort = 99.9D
                    End If
                Next Loopcnt

                '展示タイムのソート用文字変換
            ElseIf pSortKbn = 32 Then

                For Loopcnt = 1 To UBound(wShussoHyo)
                    ' Uses the same eligibility test as kind 31, but checks tenjiTime instead of
                    ' tenjiStart.
                    If wShussoHyo(Loopcnt).tenjiShinnyu.Trim <> "" AndAlso wShussoHyo(Loopcnt).tenjiShinnyu.Trim <> "K" AndAlso _
                       wShussoHyo(Loopcnt).tenjiTime <> "-" AndAlso _
                       wShussoHyo(Loopcnt).tenjiTime <> "" Then
                        wShussoHyo(Loopcnt).tenjiTimeSort = TypeChangeCom.str2Dec(wShussoHyo(Loopcnt).tenjiTime)
                    Else
                        wShussoHyo(Loopcnt).tenjiTimeSort = 99.9D
                    End If
                Next Loopcnt
            End If

            Select Case pSortKbn
                '詳細出走表(２２項目)
                Case 1 To 15, 29 To 62
                    ' Element 0 is outside the range and stays where it is.
                    ShussohyoMergeSort(pSortKbn, wShussoHyo, wTempShussoHyo, 1, UBound(wShussoHyo))
            End Select

        Catch ex As OperationCanceledException
            Throw
        Catch ex As Exception
            Throw
        Finally
            ' This runs on both success and rethrow. When an exception propagates, the caller
            ' never receives this value.
            GetSortShussohyo = wShussoHyo
        End Try
    End Function
#Region "Dispose Pattern"
    ''' <summary>
    ''' Set once the first Dispose call has run, so repeated calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are released here; the only effect is setting the flag. The shared
        ' semaphore and HttpClient belong to the class, not the instance, so they outlive every
        ' instance.
        If Not disposedValue Then
            If disposing Then
            End If
            disposedValue = True
        End If
    End Sub

    ' このコードは、破棄可能なパターンを正しく実装できるように Visual Basic によって追加されました。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。上の Dispose(disposing As Boolean) にクリーンアップ コードを記述します。
        Dispose(True)
        ' There is no finalizer in this class, so this call only matters for a subclass that adds
        ' one.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
