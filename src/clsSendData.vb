' Loads the customer list, the send list and several master tables into public DataTable
' properties, and fetches each customer's selected properties when asked. Initialize must run
' first, after cIniString and cLog are set, because every loader reads cIniString or logs through
' cLog. It opens one connection with OpenDB(False) for the customer, send-list and master loaders.
' It then closes that connection and opens another with OpenDB(True) just for the mail-account
' lookup. GetEstateFromCust takes a connection from its caller, so it does not depend on Cn, which
' Initialize leaves closed.
Imports System.Data.OleDb
Imports AutoSender.clsDB
Public Class clsSendData : Implements IDisposable

    ''' <summary>
    ''' Shared by every private loader, each of which returns False at once when it is Nothing.
    ''' </summary>
    Private Cn As OleDbConnection

    Public Property DtCust As DataTable                         '顧客データ
    Public Property DtSendData As DataTable                     '送信データ（自動送信リスト）
    Public Property DtSyumoku As DataTable                      '種目マスタ
    Public Property DtTrainStation As DataTable                 '沿線・駅マスタ
    Public Property DtTrain As DataTable                        '沿線マスタ
    Public Property DtStation As DataTable                      '駅名マスタ
    Public Property DtMadori As DataTable                       '間取マスタ
    Public Property DtAccount As DataTable                      'メールアカウントマスタ

    ''' <summary>
    ''' Supplies the SelectNumString suffix added to the customer-master and sent-list table names,
    ''' and the sender account number used by GetAccount.
    ''' </summary>
    Public Property cIniString As clsIniString
    Public Property cLog As clsLog


    '初期化
    Public Function Initialize() As Boolean
        ' Loaders run in turn and the first False stops Initialize; tables already loaded stay
        ' assigned on that path, since only the Catch disposes them.
        Try

            Cn = clsDB.OpenDB(False)
            If Cn Is Nothing Then Return False

            '顧客
            If GetCust() = False Then Return False
            '送信データ(種目除く)
            If GetSendData() = False Then Return False
            '種目
            If GetSyumokuName() = False Then Return False
            '沿線・駅
            If GetTrainStation() = False Then Return False
            '沿線(全部)
            If GetTrain() = False Then Return False
            '駅(全部)
            If GetStation() = False Then Return False
            '間取
            If GetMadori() = False Then Return False

            ' The first connection is closed before the second is opened, so only one is open at a
            ' time; only the account master is read through the OpenDB(True) connection.
            clsDB.CloseDB(Cn)
            Cn = clsDB.OpenDB(True)
            If Cn Is Nothing Then Return False
            'アカウント
            If GetAccount() = False Then Return False


            Return True
        Catch ex As Exception
            ' On any exception every loaded table is disposed and set to Nothing, so callers never
            ' see a partly loaded set.
            cLog.WriteLog("【Initialize】" + ex.Message)
            If DtCust IsNot Nothing Then DtCust.Dispose() : DtCust = Nothing
            If DtSendData IsNot Nothing Then DtSendData.Dispose() : DtSendData = Nothing
            If DtSyumoku IsNot Nothing Then DtSyumoku.Dispose() : DtSyumoku = Nothing
            If DtTrainStation IsNot Nothing Then DtTrainStation.Dispose() : DtTrainStation = Nothing
            If DtTrain IsNot Nothing Then DtTrain.Dispose() : DtTrain = Nothing
            If DtStation IsNot Nothing Then DtStation.Dispose() : DtStation = Nothing
            If DtMadori IsNot Nothing Then DtMadori.Dispose() : DtMadori = Nothing
            If DtAccount IsNot Nothing Then DtAccount.Dispose() : DtAccount = Nothing
            Return False
        Finally
            ' Runs on every exit, including the early Return False paths, so whichever connection
            ' is open at that point gets closed.
            If Cn IsNot Nothing Then clsDB.CloseDB(Cn)
        End Try
    End Function

    'データ取得 顧客
    Private Function GetCust() As Boolean
        Try

            If Cn Is Nothing Then Return False
            '顧客が存在する送信リスト のみ
            Me.DtCust = clsDB.GetData(Cn, "選択送信リスト INNER JOIN 顧客マスタ" + cIniString.SelectNumString + " ON 顧客マスタ" + cIniString.SelectNumString + ".顧客番号 = 選択送信リスト.顧客番号", "DISTINCT 選択送信リスト.顧客番号, 顧客コード, 氏名, Email, Email送信, Email2, Email送信2, Email3, Email送信3, 携帯Email, 携帯送信, 携帯Email2, 携帯送信2, 携帯Email3, 携帯送信3, 担当者, 会社_学校名, 部署名, 役職, 接客履歴")
            ' Only Nothing counts as failure, so an empty result still succeeds; the other loaders
            ' follow the same rule.
            If Me.DtCust Is Nothing Then Return False
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetCust】" + ex.Message)
            If Me.DtCust IsNot Nothing Then Me.DtCust.Dispose() : Me.DtCust = Nothing
            Return False
        Finally
        End Try
    End Function

    '送信データ取得
    Private Function GetSendData() As Boolean
        Try

            If Cn Is Nothing Then Return False
            ' The whole send list is read unfiltered, one row per list entry.
            Me.DtSendData = clsDB.GetData(Cn, "選択送信リスト")
            If Me.DtSendData Is Nothing Then Return False

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetSendData】" + ex.Message)
            If Me.DtSendData IsNot Nothing Then Me.DtSendData.Dispose() : Me.DtSendData = Nothing
            Return False
        Finally
        End Try
    End Function

    '種目　名前　取得
    Private Function GetSyumokuName() As Boolean
        Try

            If Cn Is Nothing Then Return False
            ' Rows come back ordered by ID.
            Me.DtSyumoku = clsDB.GetData(Cn, "種目マスタ ORDER BY ID")
            If Me.DtSyumoku Is Nothing Then Return False

            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetSyumokuName】" + ex.Message)
            If Me.DtSyumoku IsNot Nothing Then Me.DtSyumoku.Dispose() : Me.DtSyumoku = Nothing
            Return False
        Finally
        End Try

    End Function

    '沿線・駅 取得
    Public Function GetTrainStation() As Boolean
        Try

            If Cn Is Nothing Then Return False
            '沿線、駅
            Me.DtTrainStation = clsDB.GetData(Cn, "沿線マスタ.表示順位 AS 沿線表示順位, 沿線マスタ.沿線名, 駅名マスタ.*", "沿線マスタ", "INNER JOIN 駅名マスタ ON 沿線マスタ.沿線番号 = 駅名マスタ.沿線番号 ORDER BY 沿線マスタ.表示順位, 駅名マスタ.表示順位")
            If Me.DtTrainStation Is Nothing Then Return False
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetTrainStation】" + ex.Message)
            If Me.DtTrainStation IsNot Nothing Then Me.DtTrainStation.Dispose() : Me.DtTrainStation = Nothing
            Return False
        Finally
        End Try
    End Function


    '沿線 取得
    Private Function GetTrain() As Boolean
        Try

            If Cn Is Nothing Then Return False
            ' All lines in display order, independent of whether they have stations.
            Me.DtTrain = clsDB.GetData(Cn, "沿線マスタ ORDER BY 表示順位")
            If Me.DtTrain Is Nothing Then Return False
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetTrain】" + ex.Message)
            If Me.DtTrain IsNot Nothing Then Me.DtTrain.Dispose() : Me.DtTrain = Nothing
            Return False
        Finally
        End Try
    End Function

    '駅名 取得
    Private Function GetStation() As Boolean
        Try

            If Cn Is Nothing Then Return False
            ' Stations are grouped by line number, then by display order within each line.
            Me.DtStation = clsDB.GetData(Cn, "駅名マスタ ORDER BY 沿線番号, 表示順位")
            If Me.DtStation Is Nothing Then Return False
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetStation】" + ex.Message)
            If Me.DtStation IsNot Nothing Then Me.DtStation.Dispose() : Me.DtStation = Nothing
            Return False
        Finally
        End Try
    End Function

    '間取り　間取マスタ取得
    Private Function GetMadori() As Boolean
        Try

            If Cn Is Nothing Then Return False
            Me.DtMadori = clsDB.GetData(Cn, "B_間取マスタ ORDER BY 表示順")
            If Me.DtMadori Is Nothing Then Return False
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetMadori】" + ex.Message)
            If Me.DtMadori IsNot Nothing Then Me.DtMadori.Dispose() : Me.DtMadori = Nothing
            Return False
        Finally
        End Try
    End Function

    'メールアカウント マスタから設定されたデータを取得
    Private Function GetAccount() As Boolean
        Try

            If Cn Is Nothing Then Return False
            ' Only the row whose 番号 equals the configured SenderAccountNo is read; an unknown
            ' number gives an empty table, which still returns True.
            Me.DtAccount = clsDB.GetData(Cn, "メールアカウントマスタ" + " WHERE 番号 = " & cIniString.Config.SenderAccountNo)

            If DtAccount Is Nothing Then Return False
            Return True
        Catch ex As Exception
            cLog.WriteLog("【GetAccount】" + ex.Message)
            If DtAccount IsNot Nothing Then Me.DtAccount.Dispose() : Me.DtAccount = Nothing
            Return False
        End Try
    End Function

    '顧客 ⇒ 物件 取得
    Public Function GetEstateFromCust(ByVal lCn As OleDbConnection, ByVal CustNum As Integer, _
                                      ByVal IncludeNum As Integer, ByVal Category As Integer, _
                                      ByVal PublishCount As Integer, ByVal Order As String) As DataTable
        ' Returns up to PublishCount properties that customer CustNum selected in the given
        ' category with 希望番号 at most IncludeNum. The rows are joined with agent, owner and this
        ' customer's sent-list data. Order is appended raw after the WHERE, so it must be empty or
        ' begin with a space. It returns Nothing on a missing connection or an exception.
        Dim DtEstate As DataTable = Nothing
        Try

            If lCn Is Nothing Then Return Nothing
            '顧客⇒選択数⇒物件
            '選択数１⇒1つめの物件
            Dim sels As String = "TOP " & PublishCount & " T_取扱物件.*, 選択送信リスト.希望番号, Q_元付業者.*, Q_オーナー.*, 送信済みリスト" & cIniString.SelectNumString & ".賃料変更送信回数"
            ' The four opening parentheses pair with the closing one after each of the first four
            ' joins, as Access-style SQL needs for chained joins.
            Dim From As String = "((((T_取扱物件"
            Dim Where As String = "INNER JOIN 選択送信リスト ON T_取扱物件.物件番号 = 選択送信リスト.物件番号)" & _
                                    " LEFT OUTER JOIN Q_元付業者 ON T_取扱物件.元付業者No = Q_元付業者.元付業者番号)" & _
                                    " LEFT OUTER JOIN Q_客付業者 ON T_取扱物件.客付業者No = Q_客付業者.客付業者番号)" & _
                                    " LEFT OUTER JOIN Q_オーナー ON T_取扱物件.オーナーNo = Q_オーナー.オーナー番号) " & _
                                    " LEFT OUTER JOIN (SELECT * FROM 送信済みリスト" + cIniString.SelectNumString & _
                                    " WHERE 顧客番号 = " & CustNum & ") AS 送信済みリスト" + cIniString.SelectNumString & _
                                    " ON T_取扱物件.物件番号 = 送信済みリスト" + cIniString.SelectNumString & ".物件番号" & _
                                    " WHERE 選択送信リスト.顧客番号 = " & CustNum & " AND 選択送信リスト.希望番号 <= " & IncludeNum & " AND 選択送信リスト.カテゴリ = " & Category & Order

            ' Categories 0 and 4 read from T_取扱物件. Any other category rewrites every table
            ' reference in all three parts to T_不要物件, e.g. Category 2 queries T_不要物件.
            If Category = 0 Or Category = 4 Then
                '販売の場合はT_取扱物件より取得する　ただし、売却済みを含んでいる場合は不要よりも取得する
            Else
                'それ以外の場合は不要より取得する
                sels = sels.Replace("T_取扱物件", "T_不要物件")
                From = From.Replace("T_取扱物件", "T_不要物件")
                Where = Where.Replace("T_取扱物件", "T_不要物件")
            End If

            DtEstate = clsDB.GetData(lCn, sels, From, Where)
            ' Only category 4 retries when the result is Nothing or empty, running the same query
            ' against T_不要物件. For category 0 an empty table is returned as is. Other categories
            ' already used T_不要物件.
            If DtEstate Is Nothing OrElse DtEstate.Rows.Count <= 0 Then
                '販売の場合は更に不要より取得する
                If Category = 4 Then
                    If DtEstate IsNot Nothing Then DtEstate.Dispose() : DtEstate = Nothing
                    ' For category 4 the strings still name T_取扱物件 here, so these replacements
                    ' take effect.
                    sels = sels.Replace("T_取扱物件", "T_不要物件")
                    From = From.Replace("T_取扱物件", "T_不要物件")
                    Where = Where.Replace("T_取扱物件", "T_不要物件")

                    DtEstate = clsDB.GetData(lCn, sels, From, Where)
                End If
            End If

            Return DtEstate

        Catch ex As Exception
            cLog.WriteLog("【GetEstateFromCust】" + ex.Message)
            If DtEstate IsNot Nothing Then DtEstate.Dispose() : DtEstate = Nothing
            Return Nothing
        Finally
        End Try
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call so that repeated calls are detected.
    ''' </summary>
    Private disposedValue As Boolean ' 重複する呼び出しを検出するには

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Visual Basic が正しく実装できるように追加されたコード。
    Public Sub Dispose() Implements IDisposable.Dispose
        ' このコードを変更しないでください。クリーンアップ コードを上の Dispose(ByVal disposing As Boolean) に記述します。
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object, since Dispose has
        ' already been called.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region
End Class
