Option Explicit On


''' <summary>
''' m_FK08Info and gusrFK02_Hin are the state these functions share. Each Show function fills
''' m_FK08Info from gusrFK02_Hin and the price tables, opens FRM_FK08 modally and reads SelectedTnk
''' back. Each Get function returns one price without a dialog. The private Read functions each
''' query one price table and return 0 for a row found, 15 for no row and -255 for a failure, and
''' every caller here branches on exactly those three outcomes.
''' </summary>
Public Module FK08

    '===================================================================================
    '   定数定義
    '===================================================================================
    Private Const C_MODULE_NAME As String = "FK08"

    '===================================================================================
    '   列挙定義
    '===================================================================================
    '----------------------------------------------
    '   単価計算テーブル行インデックス
    '   (標準原価単価は売単価列のみで使用)
    '----------------------------------------------
    Private Enum rowId_Uri_Hanbai
        ''' <summary>
        ''' Row order of the sales dialog. RowCnt must stay last because Rows is sized RowCnt -
        ''' 1: 9 - 1 = 8 gives indexes 0 to 8. A rowId value is only valid for Rows built by
        ''' Initialize with the matching FK08TnkType.
        ''' </summary>
        URI_TNK1 = 0
        URI_TNK2
        URI_TNK3
        URI_TNK4
        ''' <summary>
        ''' Index 4. Only the sales and rental layouts have this row. The sales dialog fills it from
        ''' HGEN_TNK_NUKI, makes it selectable like the other master rows, and starts the cursor
        ''' here when TKA_SYURUI is UriGenTka.
        ''' </summary>
        HGEN_TNK
        HURI_TNK
        ''' <summary>
        ''' Index 6. It stays hidden until the M54 customer read returns a row, and in the sales
        ''' dialog that read runs only when TOKHIN_TANKA_KBN reaches TokHin.
        ''' </summary>
        T_H_TNK         '20240907 追加
        ''' <summary>
        ''' Index 7, filled from the M65 table, which is keyed by customer, site and item together,
        ''' so a site price applies to one customer only.
        ''' </summary>
        GENBA_H_TNK     '20240907 追加
        ''' <summary>
        ''' Index 8, the last data row. Unlike the customer and site rows it is visible from
        ''' Initialize. The sales dialog fills it from MESSON_TNK_NUKI unless a customer or site
        ''' read fails before that step.
        ''' </summary>
        MESSON_TNK      '20240907 追加
        RowCnt
    End Enum
    '20240907 追加<S>
    Private Enum rowId_Uri_Rental
        ''' <summary>
        ''' Shared by all three rental types. It has the same order as the sales layout up to
        ''' GENBA_H_TNK but no MESSON_TNK, so RowCnt is 8.
        ''' </summary>
        URI_TNK1 = 0
        URI_TNK2
        URI_TNK3
        URI_TNK4
        HGEN_TNK
        HURI_TNK
        T_H_TNK
        ''' <summary>
        ''' Index 7, the last row of the rental layout. The rental dialog fills this site row before
        ''' the customer row, which is the reverse of the sales dialog's order.
        ''' </summary>
        GENBA_H_TNK
        RowCnt
    End Enum
    Private Enum rowId_Uri_Kihon
        ''' <summary>
        ''' Basic items have no standard-cost row, so HURI_TNK is 4 here but 5 in the sales and
        ''' rental layouts. Indexes from different rowId enums cannot be mixed.
        ''' </summary>
        URI_TNK1 = 0
        URI_TNK2
        URI_TNK3
        URI_TNK4
        HURI_TNK
        T_H_TNK
        ''' <summary>
        ''' Index 6, the last row here. A rowId_Uri_Rental.T_H_TNK value, also 6, used on this array
        ''' would land on the site row instead of the customer row.
        ''' </summary>
        GENBA_H_TNK
        RowCnt
    End Enum
    Private Enum rowId_Uri_Hosyo
        ''' <summary>
        ''' Same seven-row layout as rowId_Uri_Kihon.
        ''' </summary>
        URI_TNK1 = 0
        URI_TNK2
        URI_TNK3
        URI_TNK4
        HURI_TNK
        T_H_TNK
        GENBA_H_TNK
        RowCnt
    End Enum
    '20240907 追加<E>
    Private Enum rowId_Sir
        ''' <summary>
        ''' Purchase layout. HURI_TNK is index 0 here, which is where the cursor stays for an
        ''' unlisted TKA_SYURUI.
        ''' </summary>
        HURI_TNK = 0
        ''' <summary>
        ''' Index 1. ShowSirTnkBox starts the cursor here when TKA_SYURUI is HyojunSir, and
        ''' GetSirTnk returns this master price, with the rate when it applies, for the same
        ''' setting.
        ''' </summary>
        HSIR_TNK
        ''' <summary>
        ''' Index 2, selected by TKA_SYURUI HyojunGenka in both ShowSirTnkBox and GetSirTnk.
        ''' </summary>
        HGEN_TNK
        ''' <summary>
        ''' Index 3. Hidden until the M55 supplier read finds a row, and it takes the cursor only
        ''' for a non-zero supplier price.
        ''' </summary>
        S_H_TNK
        RowCnt
    End Enum

    '--------------------------------------------------------------------------------
    '   列インデックス
    '--------------------------------------------------------------------------------
    Public Enum FK08ColIdx
        ''' <summary>
        ''' The dialog has a single price column, and every InitColIdx assignment uses this
        ''' value.
        ''' </summary>
        TrkTnk = 0
    End Enum

    '==================================================================================
    '   構造体定義
    '==================================================================================
    '----------------------------------------------------------------------------
    '   単価取得パラメータ
    '----------------------------------------------------------------------------
    Public Structure gtypFK08UriTnkArg
        ''' <summary>
        ''' Passed ByVal as a structure, so the lookups work on a copy and never change the
        ''' caller's values.
        ''' </summary>
        Public TOKSK_CD As String                       '得意先コード
        Public TOKSK_RM As String                       '得意先略名
        ''' <summary>
        ''' Picks the master price column in GetUriTnk_Hanbai and the starting row of the sales
        ''' dialog. The rental, basic and guarantee functions read TKA_SYURUI_RENT instead, so this
        ''' field has no effect on them.
        ''' </summary>
        Public TKA_SYURUI As genmTokskTkaSyurui         '金額設定単価種類
        ''' <summary>
        ''' Percentage rate. GetUriTnk_Hanbai applies it to master prices only, and
        ''' ShowUriTnkBox_Hanbai just copies it into m_FK08Info.TKA_KAKE_RATE for the dialog to use.
        ''' </summary>
        Public TKA_KAKE_RATE As Integer                 '金額設定単価掛け率
        '//20240907 追加<S>
        Public TKA_SYURUI_RENT As genmTokskTkaSyurui    '金額設定単価種類_レンタル
        ''' <summary>
        ''' Rate for the rental, basic and guarantee master prices. GetUriTnk_Rental applies it only
        ''' when the item's KAKERITU_YOUHI is Need, and ShowUriTnkBox_Rental copies it to
        ''' m_FK08Info.TKA_KAKE_RATE.
        ''' </summary>
        Public TKA_KAKE_RATE_RENT As Integer            '金額設定単価掛け率_レンタル
        '//20240907 追加<E>
        Public TAX_HSU_FL As genmTaxHsuFl               '消費税端数処理フラグ
        ''' <summary>
        ''' Rounding mode handed to Com07_RoundDecimal for every sales price this module returns or
        ''' puts into a dialog row. It is also copied to m_FK08Info.KNG_HSU_FL for the dialog.
        ''' </summary>
        Public KNG_HSU_FL As genmKngHsuFl               '金額端数処理フラグ
        ''' <summary>
        ''' Used only in the M65 key, together with TOKSK_CD and the item code, so a site price
        ''' registered under another customer is not found.
        ''' </summary>
        Public GENBA_CD As String                       '現場コード
        Public GENBA_RM As String                       '現場略名
        ''' <summary>
        ''' Compared with "&gt;= TokHin". A lower value skips the M54 customer table. In
        ''' ShowUriTnkBox_Hanbai it also skips the M65 site table, while both Get functions and the
        ''' rental dialog still read the site table.
        ''' </summary>
        Public TOKHIN_TANKA_KBN As genmTokhinTankaKbn   '得意先品単価取得フラグ

        ''' <summary>
        ''' Defaults: a rate of 100 uses prices unchanged, and TOKHIN_TANKA_KBN TokHin passes
        ''' the "&gt;= TokHin" tests, so customer prices are consulted.
        ''' </summary>
        Public Sub Initialize()
            ' Strings start as "" rather than the structure default Nothing, so the Trim calls on
            ' TOKSK_CD and TOKSK_RM in the Show functions do not throw for an argument prepared
            ' with Initialize.
            TOKSK_CD = ""
            TOKSK_RM = ""
            TKA_SYURUI = genmTokskTkaSyurui.HyojunUri
            TKA_KAKE_RATE = 100
            '//20240907 追加<S>
            TKA_SYURUI_RENT = genmTokskTkaSyurui.HyojunUri
            TKA_KAKE_RATE_RENT = 100
            '//20240907 追加<E>
            TAX_HSU_FL = genmTaxHsuFl.Down
            KNG_HSU_FL = genmKngHsuFl.Down
            GENBA_CD = ""
            GENBA_RM = ""
            TOKHIN_TANKA_KBN = genmTokhinTankaKbn.TokHin
        End Sub
    End Structure

    ''' <summary>
    ''' Purchase-side arguments for GetSirTnk and ShowSirTnkBox. Like gtypFK08UriTnkArg it is passed
    ''' ByVal, so each function works on its own copy.
    ''' </summary>
    Public Structure gtypFK08SirTnkArg
        ''' <summary>
        ''' Key for the M55 supplier read, together with the item code and gstrKaiCd. ShowSirTnkBox
        ''' does not pass it on to the dialog, so TokskCd stays empty there.
        ''' </summary>
        Public SIRSK_CD As String                       '仕入先コード
        ''' <summary>
        ''' Selects HURI, HSIR or HGEN as the master price in GetSirTnk and as the starting row in
        ''' ShowSirTnkBox. Any other value gives a price of 0 in GetSirTnk and leaves the dialog
        ''' cursor on row 0.
        ''' </summary>
        Public TKA_SYURUI As genmSirskTkaSyurui         '金額設定単価種類
        ''' <summary>
        ''' Percentage. GetSirTnk applies it only when the caller's PI_KakerituYouhi is not NotNeed,
        ''' and ShowSirTnkBox copies it to m_FK08Info.TKA_KAKE_RATE for the dialog.
        ''' </summary>
        Public TKA_KAKE_RATE As Integer                 '金額設定単価掛け率
        Public TAX_HSU_FL As genmTaxHsuFl               '消費税端数処理フラグ
        Public KNG_HSU_FL As genmKngHsuFl               '金額端数処理フラグ
        ''' <summary>
        ''' Compared with "&gt;= SirHin". A lower value skips the M55 supplier table in both
        ''' purchase functions, leaving only the master price.
        ''' </summary>
        Public SIRHIN_TANKA_KBN As genmSirhinTankaKbn   '仕入先品単価取得フラグ

        ''' <summary>
        ''' SIRHIN_TANKA_KBN SirHin passes the "&gt;= SirHin" tests, so the supplier price step
        ''' runs by default.
        ''' </summary>
        Public Sub Initialize()
            SIRSK_CD = ""
            TKA_SYURUI = genmSirskTkaSyurui.HyojunUri
            TKA_KAKE_RATE = 100
            TAX_HSU_FL = genmTaxHsuFl.Down
            KNG_HSU_FL = genmKngHsuFl.Down
            SIRHIN_TANKA_KBN = genmSirhinTankaKbn.SirHin
        End Sub
    End Structure

    '----------------------------------------------------------------------------
    '   計算ダイアログで使用する単価情報
    '----------------------------------------------------------------------------
    Public Structure gtypFK08TnkInfo
        ''' <summary>
        ''' Kin is stored rounded with KNG_HSU_FL and without the rate.
        ''' </summary>
        Public Kin As Decimal                           '単価
        '//20130329 増税対応<S>
        Public IsUseTkaKakeRate As Boolean              '単価掛け率を適用しているかどうか
        '//20130329 増税対応<E>
        Public CanSelect As Boolean                     '選択可能かどうか

        Public Sub Initialize()
            Kin = 0
            '//20130329 増税対応<S>
            IsUseTkaKakeRate = False
            '//20130329 増税対応<E>
            CanSelect = False
        End Sub
    End Structure

    '----------------------------------------------------------------------------
    '   計算ダイアログの行情報
    '----------------------------------------------------------------------------
    Public Structure gtypFK08RowInfo
        ''' <summary>
        ''' IsVisible stays False for the customer, site and supplier rows until a matching
        ''' price row is read.
        ''' </summary>
        Public Title As String                          '品区分
        Public IsVisible As Boolean                     '表示対象かどうか
        ''' <summary>
        ''' The single price cell of the row, addressed in the dialog by FK08ColIdx.TrkTnk.
        ''' </summary>
        Public TrkTnk As gtypFK08TnkInfo

        ''' <summary>
        ''' Also resets the nested TrkTnk, so a row rebuilt by gtypFK08TnkCalcInfo.Initialize
        ''' carries no Kin, CanSelect or rate flag over from an earlier dialog.
        ''' </summary>
        Public Sub Initialize()
            Title = ""
            IsVisible = False
            TrkTnk.Initialize()
        End Sub
    End Structure

    '----------------------------------------------------------------------------
    '   単価計算ダイアログ設定構造体
    '----------------------------------------------------------------------------
    Public Structure gtypFK08TnkCalcInfo
        ''' <summary>
        ''' Data exchanged with FRM_FK08 through m_FK08Info. SelectedTnk and IsSelected are read
        ''' back once the dialog closes.
        ''' </summary>
        Public TokskCd As String                        '得意先コード
        Public TokskRm As String                        '得意先略名
        ''' <summary>
        ''' Chooses the row layout in Initialize. Every index written into Rows must come from the
        ''' rowId enum that belongs to this type.
        ''' </summary>
        Public TnkType As FK08TnkType                   '単価タイプ（売上 or 仕入）
        '//20130329 増税対応<S>
        Public TKA_KAKE_RATE As Integer                 '金額設定単価掛け率
        ''' <summary>
        ''' True only when the item master's KAKERITU_YOUHI is Need. Initialize resets it to False,
        ''' so each dialog starts from the item it was opened for.
        ''' </summary>
        Public IsUseTkaKakeRate As Boolean              '単価掛け率を適用しているかどうか
        '//20130329 増税対応<E>
        Public KNG_HSU_FL As genmKngHsuFl               '金額端数処理フラグ
        ''' <summary>
        ''' Indexed with the rowId enum for TnkType. A sales array has 9 rows, rental 8, basic and
        ''' guarantee 7 each, and purchase 4.
        ''' </summary>
        Public Rows() As gtypFK08RowInfo                '行情報
        ''' <summary>
        ''' Index into Rows. The default 0 is URI_TNK1 in the sales-side layouts and HURI_TNK in the
        ''' purchase layout.
        ''' </summary>
        Public InitRowIdx As Integer                    '初期選択行インデックス
        Public InitColIdx As Integer                    '初期選択列インデックス
        ''' <summary>
        ''' Copied unchanged to the caller's output parameter, and only when IsSelected is True.
        ''' </summary>
        Public SelectedTnk As Decimal                   '選択された単価
        ''' <summary>
        ''' Cleared by Initialize before every dialog, so a False after ShowDialog means nothing was
        ''' chosen in this dialog, and the Show function then returns 100.
        ''' </summary>
        Public IsSelected As Boolean                    'アイテムが選択済かどうか

        ''' <summary>
        ''' Resets every field, then sizes Rows for the layout of PI_TnkType. Rows not marked
        ''' visible keep their Initialize defaults.
        ''' </summary>
        Public Sub Initialize(PI_TnkType As FK08TnkType)
            TokskCd = ""
            TokskRm = ""
            TnkType = PI_TnkType
            '//20130329 増税対応<S>
            TKA_KAKE_RATE = 100
            IsUseTkaKakeRate = False
            '//20130329 増税対応<E>
            KNG_HSU_FL = genmKngHsuFl.Down
            ' Row 0 is the default cursor. The Show functions move it only for the TKA_SYURUI
            ' values they list and for non-zero registered prices.
            InitRowIdx = 0
            InitColIdx = 0
            SelectedTnk = 0
            IsSelected = False

            Select Case PI_TnkType
                Case FK08TnkType.Uri_Hanbai
                    ' ReDim without Preserve discards the array from any earlier dialog. Each of
                    ' the nine new rows is then initialized and titled below, so none keeps a
                    ' Nothing Title or a price from before.
                    ReDim Rows(rowId_Uri_Hanbai.RowCnt - 1)
                    With Rows(rowId_Uri_Hanbai.URI_TNK1)
                        .Initialize()
                        .Title = "売上単価1"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hanbai.URI_TNK2)
                        .Initialize()
                        .Title = "売上単価2"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hanbai.URI_TNK3)
                        .Initialize()
                        .Title = "売上単価3"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hanbai.URI_TNK4)
                        .Initialize()
                        .Title = "売上単価4"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hanbai.HGEN_TNK)
                        .Initialize()
                        .Title = "標準原価単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hanbai.HURI_TNK)
                        .Initialize()
                        .Title = "標準売上単価"
                        .IsVisible = True
                    End With
                    ' Customer and site rows start hidden. The show functions make them
                    ' visible only when a registered price row exists.
                    With Rows(rowId_Uri_Hanbai.T_H_TNK)
                        .Initialize()
                        .Title = "得意先商品別単価"
                    End With
                    With Rows(rowId_Uri_Hanbai.GENBA_H_TNK)
                        .Initialize()
                        .Title = "現場別商品単価"
                    End With
                    '//20130430 追加<S>
                    With Rows(rowId_Uri_Hanbai.MESSON_TNK)
                        .Initialize()
                        .Title = "滅失単価"
                        .IsVisible = True
                    End With
                    '//20130430 追加<E>
                '//20240907 追加
                Case FK08TnkType.Uri_Rental_Ikkatu, FK08TnkType.Uri_Rental_Hi, FK08TnkType.Uri_Rental_Tuki
                    ' The three rental types build an identical eight-row array, and only TnkType
                    ' tells them apart for FRM_FK08.
                    ReDim Rows(rowId_Uri_Rental.RowCnt - 1)
                    With Rows(rowId_Uri_Rental.URI_TNK1)
                        .Initialize()
                        .Title = "売上単価1"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Rental.URI_TNK2)
                        .Initialize()
                        .Title = "売上単価2"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Rental.URI_TNK3)
                        .Initialize()
                        .Title = "売上単価3"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Rental.URI_TNK4)
                        .Initialize()
                        .Title = "売上単価4"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Rental.HGEN_TNK)
                        .Initialize()
                        .Title = "標準原価単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Rental.HURI_TNK)
                        .Initialize()
                        .Title = "標準売上単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Rental.T_H_TNK)
                        .Initialize()
                        .Title = "得意先商品別単価"
                    End With
                    With Rows(rowId_Uri_Rental.GENBA_H_TNK)
                        .Initialize()
                        .Title = "現場別商品単価"
                    End With
                Case FK08TnkType.Uri_Kihon
                    ' Basic items get seven rows with no standard-cost row, so from here on only
                    ' rowId_Uri_Kihon indexes fit this array.
                    ReDim Rows(rowId_Uri_Kihon.RowCnt - 1)
                    With Rows(rowId_Uri_Kihon.URI_TNK1)
                        .Initialize()
                        .Title = "売上単価1"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Kihon.URI_TNK2)
                        .Initialize()
                        .Title = "売上単価2"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Kihon.URI_TNK3)
                        .Initialize()
                        .Title = "売上単価3"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Kihon.URI_TNK4)
                        .Initialize()
                        .Title = "売上単価4"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Kihon.HURI_TNK)
                        .Initialize()
                        .Title = "標準売上単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Kihon.T_H_TNK)
                        .Initialize()
                        .Title = "得意先商品別単価"
                    End With
                    With Rows(rowId_Uri_Kihon.GENBA_H_TNK)
                        .Initialize()
                        .Title = "現場別商品単価"
                    End With
                Case FK08TnkType.Uri_Hosyo
                    ' Same seven rows and titles as the basic layout. Only TnkType differs.
                    ReDim Rows(rowId_Uri_Hosyo.RowCnt - 1)
                    With Rows(rowId_Uri_Hosyo.URI_TNK1)
                        .Initialize()
                        .Title = "売上単価1"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hosyo.URI_TNK2)
                        .Initialize()
                        .Title = "売上単価2"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hosyo.URI_TNK3)
                        .Initialize()
                        .Title = "売上単価3"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hosyo.URI_TNK4)
                        .Initialize()
                        .Title = "売上単価4"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hosyo.HURI_TNK)
                        .Initialize()
                        .Title = "標準売上単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Uri_Hosyo.T_H_TNK)
                        .Initialize()
                        .Title = "得意先商品別単価"
                    End With
                    With Rows(rowId_Uri_Hosyo.GENBA_H_TNK)
                        .Initialize()
                        .Title = "現場別商品単価"
                    End With
                Case FK08TnkType.Sir
                    ' Four rows. The three master rows are visible at once, and the supplier row
                    ' waits for ShowSirTnkBox to find an M55 row.
                    ReDim Rows(rowId_Sir.RowCnt - 1)
                    With Rows(rowId_Sir.HURI_TNK)
                        .Initialize()
                        .Title = "標準売上単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Sir.HSIR_TNK)
                        .Initialize()
                        .Title = "標準仕入単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Sir.HGEN_TNK)
                        .Initialize()
                        .Title = "標準原価単価"
                        .IsVisible = True
                    End With
                    With Rows(rowId_Sir.S_H_TNK)
                        .Initialize()
                        .Title = "仕入先商品別単価"
                    End With
                ' Any other type leaves Rows as it was before this call.
                Case Else
                    ' 処理なし
            End Select
        End Sub

    End Structure

    '----------------------------------------------------------------------------
    '   単価取得元構造体
    '----------------------------------------------------------------------------
    Private Structure typMstTnk
        ''' <summary>
        ''' One price per category column of the per-customer or per-site tables. The supplier
        ''' read fills only TRK_TNK_NUKI.
        ''' </summary>
        Public TRK_TNK_NUKI As Decimal
        ''' <summary>
        ''' Filled from URI_TNK_NUKI_RENT and used for Rent_Ikkatu items.
        ''' </summary>
        Public TRK_TNK_NUKI_RENT As Decimal
        ''' <summary>
        ''' Filled from URI_TNK_NUKI_HI and used for Rent_Uri, Rent_HigimeIkkatu and Rent_Higime.
        ''' </summary>
        Public TRK_TNK_NUKI_HI As Decimal
        ''' <summary>
        ''' Filled from URI_TNK_NUKI_TUKI and used for the three month-based rental categories.
        ''' </summary>
        Public TRK_TNK_NUKI_TUKI As Decimal
        ''' <summary>
        ''' Filled from URI_TNK_NUKI_KIHON and used for SystemUse when PI_KihonFl is True.
        ''' </summary>
        Public TRK_TNK_NUKI_KIHON As Decimal
        ''' <summary>
        ''' Filled from URI_TNK_NUKI_HOSYO and used for SystemUse when PI_KihonFl is False.
        ''' </summary>
        Public TRK_TNK_NUKI_HOSYO As Decimal

        Public Sub Initialize()
            TRK_TNK_NUKI = 0
            TRK_TNK_NUKI_RENT = 0
            TRK_TNK_NUKI_HI = 0
            TRK_TNK_NUKI_TUKI = 0
            TRK_TNK_NUKI_KIHON = 0
            TRK_TNK_NUKI_HOSYO = 0
        End Sub

    End Structure

    '==================================================================================
    '   列挙定義
    '==================================================================================
    Public Enum FK08TnkType
        ''' <summary>
        ''' Picks the row layout in gtypFK08TnkCalcInfo.Initialize. ShowUriTnkBox_Rental maps the
        ''' item category to a rental, basic or guarantee type, while the sales and purchase dialogs
        ''' pass Uri_Hanbai and Sir.
        ''' </summary>
        Uri_Hanbai = 0
        '//20240907 追加<S>
        Uri_Rental_Ikkatu
        Uri_Rental_Hi
        Uri_Rental_Tuki
        '//20240907 追加<E>
        Uri_Hosyo
        ''' <summary>
        ''' Chosen for SystemUse when PI_KihonFl is True. Uri_Hosyo is chosen when it is False.
        ''' </summary>
        Uri_Kihon
        Sir
    End Enum

    Public Enum FK08GetUriTnk_SorceTable
        ''' <summary>
        ''' None remains when no price was chosen, for example an unlisted category in
        ''' GetUriTnk_Rental.
        ''' </summary>
        None = 0
        ''' <summary>
        ''' Set only after a successful item master read in the Get functions. A missing item leaves
        ''' None with a price of 0.
        ''' </summary>
        Hin = 1
        ''' <summary>
        ''' The M54 per-customer table supplied the price, which is returned without the rate.
        ''' </summary>
        TokHinTnk = 2
        ''' <summary>
        ''' The M65 per-site table supplied the price, also without the rate. It wins over the
        ''' customer table in both Get functions because it is read first.
        ''' </summary>
        GenHinTnk = 3
    End Enum

    '==================================================================================
    '   変数定義
    '==================================================================================
    '----------------------------------------------------------------------------
    '   単価計算ダイアログ設定構造体グローバル変数
    '----------------------------------------------------------------------------
    Public m_FK08Info As gtypFK08TnkCalcInfo

    '**********************************************************************************
    '　機能：登録されている売上単価を取得する(品区分：販売)
    '　引数：（I）PI_UriTnkArg        :単価取得パラメータ
    '　　　：（I）PI_HinCd            :品コード
    '　　　：（O）PO_UriTnk           :取得した単価
    '　　　：（O）PO_SourceTable      :取得元テーブル
    '　戻値：0      :正常
    '　　　：0以外  :エラー
    '　備考：正常終了時、PO_UriTnk, PO_SourceTableはそれぞれ、取得単価の値、取得元テーブル名が
    '　　　：設定されます。
    '　　　：単価取得処理では、以下の順で単価を取得する。
    '　　　：（１）得意先商品単価（現場別）マスタから取得
    '　　　：（２）得意先商品単価（得意先別）マスタから取得  … PI_UriTnkArg.TOKHIN_TANKA_KBNの設定による
    '　　　：（３）商品マスタから取得   … PI_UriTnkArg.TKA_SYURUIの設定による（掛け率設定有）
    '　　　：登録されていれば金額、なければ０を返却する。
    '**********************************************************************************
    Public Function GetUriTnk_Hanbai(ByVal PI_UriTnkArg As gtypFK08UriTnkArg, _
                                     ByVal PI_HinCd As String, _
                                     ByRef PO_UriTnk As Decimal, _
                                     ByRef PO_SourceTable As FK08GetUriTnk_SorceTable) As Integer

        ' Returns 0 on success and -255 on a read error or an exception. A price registered
        ' nowhere, or an item missing from the master, still returns 0 with PO_UriTnk = 0.
        Dim RtnCd As Integer = -255
        ' Text left here by the table reads or by the Catch is shown once by the Finally block.
        ' The reads receive this variable ByRef as PO_ErrMsg.
        Dim RtnMsg As String = ""

        Dim iRet As Integer
        ' Reused by the M65 and M54 reads. Each read clears it before querying, so only the values
        ' of the latest read are present.
        Dim TnkInfo As typMstTnk
        ' Stays 100 when the rate is off, so price × 100 / 100 returns the master price unchanged.
        Dim iKakeRatio As Integer = 100
        ' Defaults to True: the rate applies unless a successful item master read says NotNeed.
        Dim UseKakeRatio As Boolean = True
        ' Becomes True once a source supplies the price, and each later source step runs only
        ' while it is still False.
        Dim IsTnkKakeTaisyou As Boolean = False
        Dim IsReadedHinMst As Boolean = False
        Dim uriTnk As Decimal = 0

        Try
            '---------------------------------------------------------------------------
            '   パラメータ初期化
            '---------------------------------------------------------------------------
            PO_UriTnk = 0
            PO_SourceTable = FK08GetUriTnk_SorceTable.None

            '---------------------------------------------------------------------------
            '   掛け率適用要否の取得
            '---------------------------------------------------------------------------
            Dim tmpRet As Integer
            ' The item master is read once here, before the site and customer lookups. tmpRet
            ' and gusrFK02_Hin from this read are reused in the master-price step below,
            ' because IsReadedHinMst is set whatever the result.
            tmpRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
            ' Only a successful read with KAKERITU_YOUHI = NotNeed turns the rate off. A
            ' missing item or a read error leaves UseKakeRatio True, but a missing item then
            ' yields 0 in the master step anyway.
            If tmpRet = 0 Then
                If gusrFK02_Hin.KAKERITU_YOUHI = genmKakerituYouhi.NotNeed Then
                    UseKakeRatio = False
                End If
            End If
            IsReadedHinMst = True

            '---------------------------------------------------------------------------
            '   掛け率取得
            '---------------------------------------------------------------------------
            If UseKakeRatio = True Then
                ' TKA_KAKE_RATE is a percentage, so 100 leaves the master price unchanged. It
                ' only reaches the master-price step. Site and customer prices are returned as
                ' registered, without the rate.
                iKakeRatio = PI_UriTnkArg.TKA_KAKE_RATE
            End If

            '---------------------------------------------------------------------------
            '   現場別品単価情報取得
            '---------------------------------------------------------------------------
            If IsTnkKakeTaisyou = False Then
                ' Result 0 means a row exists for this customer, site and item. Result 15 means
                ' there is none, and the search goes on.
                iRet = Read_M65_GENBA_HIN_TNK(PI_UriTnkArg.TOKSK_CD, PI_UriTnkArg.GENBA_CD, PI_HinCd, TnkInfo, RtnMsg)
                ' A found site row stops the search even when its price is 0. A registered
                ' zero is returned as the price, and the customer and master prices are not
                ' consulted.
                If iRet = 0 Then
                    ' The sales column URI_TNK_NUKI is used here. The category columns the read
                    ' also fills are ignored.
                    uriTnk = TnkInfo.TRK_TNK_NUKI
                    PO_SourceTable = FK08GetUriTnk_SorceTable.GenHinTnk
                    IsTnkKakeTaisyou = True
                ElseIf iRet = 15 Then
                    '処理なし
                Else
                    ' Any result other than 0 or 15 ends the lookup with -255. RtnMsg already
                    ' holds the read's error text, and the Finally block shows it on the way
                    ' out.
                    GoTo PROC_END
                End If
            End If

            '---------------------------------------------------------------------------
            '   得意先別品単価情報取得
            '---------------------------------------------------------------------------
            If PI_UriTnkArg.TOKHIN_TANKA_KBN >= genmTokhinTankaKbn.TokHin Then
                If IsTnkKakeTaisyou = False Then
                    ' Reached only when no site row exists. The read overwrites TnkInfo with the
                    ' customer row's prices.
                    iRet = Read_M54_TOKSK_HIN_TNK(PI_UriTnkArg.TOKSK_CD, PI_HinCd, TnkInfo, RtnMsg)
                    If iRet = 0 Then
                        ' The registered customer price is returned without the rate and, like the
                        ' site price, passes only through the final rounding.
                        uriTnk = TnkInfo.TRK_TNK_NUKI
                        PO_SourceTable = FK08GetUriTnk_SorceTable.TokHinTnk
                        IsTnkKakeTaisyou = True
                    ElseIf iRet = 15 Then
                        '処理なし
                    Else
                        GoTo PROC_END
                    End If
                End If
            End If

            '---------------------------------------------------------------------------
            '   品マスタ情報取得
            '---------------------------------------------------------------------------
            If IsTnkKakeTaisyou = False Then
                If IsReadedHinMst = False Then
                    tmpRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
                End If
                ' tmpRet still holds the result of the master read made before the site
                ' lookup. The master is not queried a second time.
                If tmpRet = 0 Then
                    ' Worked example: HURI_TNK_NUKI 1,250 at a rate of 80 gives 1,250 × 80 /
                    ' 100 = 1,000. A TKA_SYURUI outside these six cases leaves the price at 0
                    ' while the source is still reported as Hin.
                    Select Case PI_UriTnkArg.TKA_SYURUI
                        Case genmTokskTkaSyurui.HyojunUri
                            uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI * iKakeRatio) / 100
                        Case genmTokskTkaSyurui.UriTka1
                            uriTnk = (gusrFK02_Hin.URI_TNK1_NUKI * iKakeRatio) / 100
                        Case genmTokskTkaSyurui.UriTka2
                            uriTnk = (gusrFK02_Hin.URI_TNK2_NUKI * iKakeRatio) / 100
                        Case genmTokskTkaSyurui.UriTka3
                            uriTnk = (gusrFK02_Hin.URI_TNK3_NUKI * iKakeRatio) / 100
                        Case genmTokskTkaSyurui.UriTka4
                            uriTnk = (gusrFK02_Hin.URI_TNK4_NUKI * iKakeRatio) / 100
                        ' The standard cost price can be chosen as the sales basis, and it takes
                        ' the rate like the other master prices.
                        Case genmTokskTkaSyurui.UriGenTka
                            uriTnk = (gusrFK02_Hin.HGEN_TNK_NUKI * iKakeRatio) / 100
                    End Select
                    PO_SourceTable = FK08GetUriTnk_SorceTable.Hin
                    IsTnkKakeTaisyou = True
                ElseIf tmpRet = 15 Then
                    ' A missing item ends the search at 0. The source stays None because it is set
                    ' only in the branch above, and the call still returns 0.
                    uriTnk = 0
                    IsTnkKakeTaisyou = True
                Else
                    ' RtnMsg is empty here, because the site and customer reads cleared it and did
                    ' not fail, so this -255 comes without a message.
                    GoTo PROC_END
                End If
            End If
            '---------------------------------------------------------------------------
            '   金額端数処理
            '---------------------------------------------------------------------------
            uriTnk = Com07_RoundDecimal(uriTnk, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
            PO_UriTnk = uriTnk

            '処理成功
            RtnCd = 0
            ' Leaving the Try by GoTo still runs Finally, where an empty RtnMsg shows nothing.
            GoTo PROC_END

        Catch ex As Exception
            ' Frame 0 of a new StackTrace is this method, so the message names this module's
            ' type and method.
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            RtnMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            'メッセージ有のときにメッセージ出力
            If RtnMsg <> "" Then
                ' By the time the caller receives -255, the user has already seen this message, so
                ' the caller gets only the code.
                MessageBox.Show(RtnMsg, C_MODULE_NAME, _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
PROC_END:
        ' Placed after the Try, so it runs on the normal path, after each GoTo and after an
        ' exception.
        GetUriTnk_Hanbai = RtnCd

    End Function

    '**********************************************************************************
    '　機能：登録されている売上単価を取得する
    '　引数：（I）PI_UriTnkArg        :単価取得パラメータ
    '　　　：（I）PI_HinCd            :品コード
    '　　　：（O）PO_UriTnk           :取得した単価
    '　　　：（O）PO_SourceTable      :取得元テーブル
    '　戻値：0      :正常
    '　　　：0以外  :エラー
    '　備考：正常終了時、PO_UriTnk, PO_SourceTableはそれぞれ、取得単価の値、取得元テーブル名が
    '　　　：設定されます。
    '　　　：単価取得処理では、以下の順で単価を取得する。
    '　　　：（１）得意先商品単価（現場別）マスタから取得
    '　　　：（２）得意先商品単価（得意先別）マスタから取得  … PI_UriTnkArg.TOKHIN_TANKA_KBNの設定による
    '　　　：（３）商品マスタから取得   … PI_UriTnkArg.TKA_SYURUI_RENTの設定による（掛け率設定有）
    '　　　：登録されていれば金額、なければ０を返却する。
    '**********************************************************************************
    Public Function GetUriTnk_Rental(ByVal PI_UriTnkArg As gtypFK08UriTnkArg, _
                                     ByVal PI_HinCd As String, _
                                     ByVal PI_HinSyuBnr As genmHinSyuBnr, _
                                     ByRef PO_UriTnk As Decimal, _
                                     ByRef PO_SourceTable As FK08GetUriTnk_SorceTable, _
                                     ByVal PI_KihonFl As Boolean) As Integer

        ' Same source order as GetUriTnk_Hanbai: site, then customer, then master. The price
        ' column is chosen by PI_HinSyuBnr, and PI_KihonFl picks KIHON or HOSYO for SystemUse.
        ' Returns 0 on success, -255 on a read error or exception.
        Dim RtnCd As Integer = -255
        ' Same role as in GetUriTnk_Hanbai: any text left here is shown once by the Finally block.
        Dim RtnMsg As String = ""

        Dim iRet As Integer
        ' Reused by the M65 and M54 reads, each of which clears it before its query.
        Dim TnkInfo As typMstTnk
        ' Unlike GetUriTnk_Hanbai, the rate applies only when KAKERITU_YOUHI is Need, and any
        ' other value keeps 100.
        Dim iKakeRatio As Integer = 100
        ' Becomes True once a source supplies a price for a listed category. Rows for unlisted
        ' categories never set it.
        Dim IsTnkKakeTaisyou As Boolean = False
        Dim uriTnk As Decimal = 0

        Try
            '---------------------------------------------------------------------------
            '   パラメータ初期化
            '---------------------------------------------------------------------------
            PO_UriTnk = 0
            ' Cleared first, so an error or an unlisted category returns 0 and None.
            PO_SourceTable = FK08GetUriTnk_SorceTable.None
            '---------------------------------------------------------------------------
            '   現場別品単価情報取得
            '---------------------------------------------------------------------------
            If IsTnkKakeTaisyou = False Then
                ' Unlike GetUriTnk_Hanbai, the item master is not read before this step.
                ' Whether the rate applies is decided only if the search reaches the master
                ' step.
                iRet = Read_M65_GENBA_HIN_TNK(PI_UriTnkArg.TOKSK_CD, PI_UriTnkArg.GENBA_CD, PI_HinCd, TnkInfo, RtnMsg)
                ' A site row found for a category not listed below leaves IsTnkKakeTaisyou
                ' False. The search then carries on to the customer and master prices.
                If iRet = 0 Then
                    ' Category to column: Rent_Ikkatu uses RENT; Rent_Uri and the day-based
                    ' categories use HI; the month-based ones use TUKI; SystemUse uses KIHON
                    ' or HOSYO. The same mapping is repeated for the customer and master
                    ' steps.
                    Select Case PI_HinSyuBnr
                        Case genmHinSyuBnr.Rent_Ikkatu
                            uriTnk = TnkInfo.TRK_TNK_NUKI_RENT
                            PO_SourceTable = FK08GetUriTnk_SorceTable.GenHinTnk
                            IsTnkKakeTaisyou = True
                            Exit Select
                        Case genmHinSyuBnr.Rent_Uri, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                            uriTnk = TnkInfo.TRK_TNK_NUKI_HI
                            PO_SourceTable = FK08GetUriTnk_SorceTable.GenHinTnk
                            IsTnkKakeTaisyou = True
                            Exit Select
                        Case genmHinSyuBnr.Rent_TukigimeOnly, genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                            uriTnk = TnkInfo.TRK_TNK_NUKI_TUKI
                            PO_SourceTable = FK08GetUriTnk_SorceTable.GenHinTnk
                            IsTnkKakeTaisyou = True
                            Exit Select
                        Case genmHinSyuBnr.SystemUse
                            ' PI_KihonFl True selects the KIHON column and False the HOSYO
                            ' column. This holds only for SystemUse; other categories ignore
                            ' the flag.
                            If PI_KihonFl = True Then
                                uriTnk = TnkInfo.TRK_TNK_NUKI_KIHON
                                PO_SourceTable = FK08GetUriTnk_SorceTable.GenHinTnk
                                IsTnkKakeTaisyou = True
                            Else
                                uriTnk = TnkInfo.TRK_TNK_NUKI_HOSYO
                                PO_SourceTable = FK08GetUriTnk_SorceTable.GenHinTnk
                                IsTnkKakeTaisyou = True
                            End If
                        Case Else
                            '処理なし
                    End Select
                ElseIf iRet = 15 Then
                    '処理なし
                Else
                    ' A site read error stops before the customer and master steps. The M65 error
                    ' text in RtnMsg is shown by the Finally block.
                    GoTo PROC_END
                End If
            End If

            '---------------------------------------------------------------------------
            '   得意先別品単価情報取得
            '---------------------------------------------------------------------------
            If PI_UriTnkArg.TOKHIN_TANKA_KBN >= genmTokhinTankaKbn.TokHin Then
                If IsTnkKakeTaisyou = False Then
                    ' Overwrites TnkInfo. The site values are no longer needed once the search
                    ' gets here.
                    iRet = Read_M54_TOKSK_HIN_TNK(PI_UriTnkArg.TOKSK_CD, PI_HinCd, TnkInfo, RtnMsg)
                    ' A registered customer row stops the search even at 0, but only for the
                    ' categories listed. An unlisted category falls through to the master
                    ' step.
                    If iRet = 0 Then
                        Select Case PI_HinSyuBnr
                            Case genmHinSyuBnr.Rent_Ikkatu
                                uriTnk = TnkInfo.TRK_TNK_NUKI_RENT
                                PO_SourceTable = FK08GetUriTnk_SorceTable.TokHinTnk
                                IsTnkKakeTaisyou = True
                                Exit Select
                            Case genmHinSyuBnr.Rent_Uri, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                                uriTnk = TnkInfo.TRK_TNK_NUKI_HI
                                PO_SourceTable = FK08GetUriTnk_SorceTable.TokHinTnk
                                IsTnkKakeTaisyou = True
                                Exit Select
                            Case genmHinSyuBnr.Rent_TukigimeOnly, genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                                uriTnk = TnkInfo.TRK_TNK_NUKI_TUKI
                                PO_SourceTable = FK08GetUriTnk_SorceTable.TokHinTnk
                                IsTnkKakeTaisyou = True
                                Exit Select
                            Case genmHinSyuBnr.SystemUse
                                If PI_KihonFl = True Then
                                    uriTnk = TnkInfo.TRK_TNK_NUKI_KIHON
                                    PO_SourceTable = FK08GetUriTnk_SorceTable.TokHinTnk
                                    IsTnkKakeTaisyou = True
                                Else
                                    uriTnk = TnkInfo.TRK_TNK_NUKI_HOSYO
                                    PO_SourceTable = FK08GetUriTnk_SorceTable.TokHinTnk
                                    IsTnkKakeTaisyou = True
                                End If
                            Case Else
                                '処理なし
                        End Select
                    ElseIf iRet = 15 Then
                        '処理なし
                    Else
                        ' A customer read error returns -255, and the Finally block shows the M54
                        ' error text.
                        GoTo PROC_END
                    End If
                End If
            End If

            '---------------------------------------------------------------------------
            '   品マスタ情報取得
            '---------------------------------------------------------------------------
            If IsTnkKakeTaisyou = False Then
                ' Refills gusrFK02_Hin, which every master branch below reads. iRet is reused for
                ' the result.
                iRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
                If iRet = 0 Then
                    '掛け比率
                    If gusrFK02_Hin.KAKERITU_YOUHI = genmKakerituYouhi.Need Then
                        ' TKA_KAKE_RATE_RENT, not TKA_KAKE_RATE, is applied to every rental,
                        ' basic and guarantee master price.
                        iKakeRatio = PI_UriTnkArg.TKA_KAKE_RATE_RENT
                    End If
                    Select Case PI_HinSyuBnr
                        Case genmHinSyuBnr.Rent_Ikkatu
                            ' A TKA_SYURUI_RENT not listed here, UriGenTka included, falls
                            ' back to the standard sales price. The rental layout has no
                            ' cost-price source in this lookup.
                            Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                Case genmTokskTkaSyurui.HyojunUri
                                    ' Worked example: HURI_TNK_NUKI_RENT 3,000 at a rate of 90
                                    ' gives 3,000 × 90 / 100 = 2,700 before rounding.
                                    uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_RENT * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka1
                                    uriTnk = (gusrFK02_Hin.URI_TNK1_NUKI_RENT * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka2
                                    uriTnk = (gusrFK02_Hin.URI_TNK2_NUKI_RENT * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka3
                                    uriTnk = (gusrFK02_Hin.URI_TNK3_NUKI_RENT * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka4
                                    uriTnk = (gusrFK02_Hin.URI_TNK4_NUKI_RENT * iKakeRatio) / 100
                                Case Else
                                    uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_RENT * iKakeRatio) / 100
                            End Select
                            ' Set inside each listed category only, so an unlisted category keeps
                            ' None.
                            PO_SourceTable = FK08GetUriTnk_SorceTable.Hin
                            IsTnkKakeTaisyou = True
                            Exit Select
                        Case genmHinSyuBnr.Rent_Uri, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                            ' Same rule as Rent_Ikkatu, applied to the HI columns. For example,
                            ' URI_TNK2_NUKI_HI 500 at a rate of 120 gives 500 × 120 / 100 = 600
                            ' before rounding.
                            Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                Case genmTokskTkaSyurui.HyojunUri
                                    uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_HI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka1
                                    uriTnk = (gusrFK02_Hin.URI_TNK1_NUKI_HI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka2
                                    uriTnk = (gusrFK02_Hin.URI_TNK2_NUKI_HI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka3
                                    uriTnk = (gusrFK02_Hin.URI_TNK3_NUKI_HI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka4
                                    uriTnk = (gusrFK02_Hin.URI_TNK4_NUKI_HI * iKakeRatio) / 100
                                Case Else
                                    uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_HI * iKakeRatio) / 100
                            End Select
                            PO_SourceTable = FK08GetUriTnk_SorceTable.Hin
                            IsTnkKakeTaisyou = True
                            Exit Select
                        Case genmHinSyuBnr.Rent_TukigimeOnly, genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                            ' The month-based categories read the TUKI columns under the same
                            ' TKA_SYURUI_RENT rule and fallback.
                            Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                Case genmTokskTkaSyurui.HyojunUri
                                    uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_TUKI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka1
                                    uriTnk = (gusrFK02_Hin.URI_TNK1_NUKI_TUKI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka2
                                    uriTnk = (gusrFK02_Hin.URI_TNK2_NUKI_TUKI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka3
                                    uriTnk = (gusrFK02_Hin.URI_TNK3_NUKI_TUKI * iKakeRatio) / 100
                                Case genmTokskTkaSyurui.UriTka4
                                    uriTnk = (gusrFK02_Hin.URI_TNK4_NUKI_TUKI * iKakeRatio) / 100
                                Case Else
                                    uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_TUKI * iKakeRatio) / 100
                            End Select
                            PO_SourceTable = FK08GetUriTnk_SorceTable.Hin
                            IsTnkKakeTaisyou = True
                            Exit Select
                        Case genmHinSyuBnr.SystemUse
                            ' True reads the KIHON columns and False the HOSYO columns, each under
                            ' the same TKA_SYURUI_RENT rule and fallback to the standard sales
                            ' price.
                            If PI_KihonFl = True Then
                                Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                    Case genmTokskTkaSyurui.HyojunUri
                                        uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_KIHON * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka1
                                        uriTnk = (gusrFK02_Hin.URI_TNK1_NUKI_KIHON * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka2
                                        uriTnk = (gusrFK02_Hin.URI_TNK2_NUKI_KIHON * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka3
                                        uriTnk = (gusrFK02_Hin.URI_TNK3_NUKI_KIHON * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka4
                                        uriTnk = (gusrFK02_Hin.URI_TNK4_NUKI_KIHON * iKakeRatio) / 100
                                    Case Else
                                        uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_KIHON * iKakeRatio) / 100
                                End Select
                                PO_SourceTable = FK08GetUriTnk_SorceTable.Hin
                                IsTnkKakeTaisyou = True
                            Else
                                Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                    Case genmTokskTkaSyurui.HyojunUri
                                        uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_HOSYO * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka1
                                        uriTnk = (gusrFK02_Hin.URI_TNK1_NUKI_HOSYO * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka2
                                        uriTnk = (gusrFK02_Hin.URI_TNK2_NUKI_HOSYO * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka3
                                        uriTnk = (gusrFK02_Hin.URI_TNK3_NUKI_HOSYO * iKakeRatio) / 100
                                    Case genmTokskTkaSyurui.UriTka4
                                        uriTnk = (gusrFK02_Hin.URI_TNK4_NUKI_HOSYO * iKakeRatio) / 100
                                    Case Else
                                        uriTnk = (gusrFK02_Hin.HURI_TNK_NUKI_HOSYO * iKakeRatio) / 100
                                End Select
                                PO_SourceTable = FK08GetUriTnk_SorceTable.Hin
                                IsTnkKakeTaisyou = True
                            End If
                        ' An unlisted category leaves the price at 0 and the source at None,
                        ' and the call still returns 0.
                        Case Else
                            '処理なし
                    End Select
                ElseIf iRet = 15 Then
                    ' An item missing from the master is not an error: the price is 0 and the
                    ' call succeeds.
                    uriTnk = 0
                    IsTnkKakeTaisyou = True
                Else
                    ' Other master read results return -255. RtnMsg was cleared by the earlier
                    ' reads, so no message appears.
                    GoTo PROC_END
                End If
            End If

            '---------------------------------------------------------------------------
            '   金額端数処理
            '---------------------------------------------------------------------------
            uriTnk = Com07_RoundDecimal(uriTnk, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
            ' The value was rounded just above, after the rate, with the same digits and
            ' KNG_HSU_FL as the sales lookup.
            PO_UriTnk = uriTnk

            '処理成功
            RtnCd = 0
            GoTo PROC_END

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            RtnMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            'メッセージ有のときにメッセージ出力
            If RtnMsg <> "" Then
                MessageBox.Show(RtnMsg, C_MODULE_NAME, _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
PROC_END:
        ' Returns -255 on every path that did not reach the success assignment.
        GetUriTnk_Rental = RtnCd
    End Function


    '**********************************************************************************
    '　機能：単価計算ダイアログを表示する(品区分：販売)
    '　引数：（I)PI_OwnerForm  :
    '　　　：（I)PI_UriTnkArg  :
    '　　　：（I)PI_HinCd      :
    '　　　：（O)PO_UriTnk     :
    '　戻値：0      :正常
    '　　　：0以外  :エラー
    '　備考：戻り値0の時に金額が取得できます。ダイアログ上で有効な値が選択されていなかった場合、
    '　　　：0以外が返却されます。
    '**********************************************************************************
    Public Function ShowUriTnkBox_Hanbai(ByRef PI_OwnerForm As Form, _
                                 ByVal PI_UriTnkArg As gtypFK08UriTnkArg, _
                                 ByVal PI_HinCd As String, _
                                 ByVal PI_HinSyuBnr As genmHinSyuBnr, _
                                 ByRef PO_UriTnk As Decimal) As Integer

        ' Returns 0 with the chosen price, or 100 when the dialog closes without a selection.
        ' Returns -255 when the item master or a price table cannot be read, when the dialog
        ' is Abort on creation, or on an exception.
        Dim RtnCd As Integer = -255
        ' Holds the missing-item text or a read's error text. Finally shows it after the dialog
        ' object has been disposed.
        Dim RtnMsg As String = ""
        Dim iRet As Integer
        ' Reused by the M54 and M65 reads. Each clears it, so the site step sees only site values.
        Dim TnkInfo As typMstTnk

        ' Declared before the Try so Finally can dispose it when a GoTo or an exception leaves
        ' after construction.
        Dim dlg As FRM_FK08 = Nothing
        Try
            '/------------------------------------------------------------------------------
            '/   パラメータ初期化
            '/------------------------------------------------------------------------------
            PO_UriTnk = 0

            '/------------------------------------------------------------------------------
            '/   単価計算ダイアログ設定構造体設定
            '/------------------------------------------------------------------------------
            '
            '///<単価タイプ、得意先>
            With m_FK08Info
                ' m_FK08Info is the module-wide data handed to FRM_FK08. Initialize resizes
                ' Rows for the sales layout and clears IsSelected and SelectedTnk, so nothing
                ' left by an earlier call counts as this call's selection.
                .Initialize(FK08TnkType.Uri_Hanbai)

                ' TOKSK_CD and TOKSK_RM must not be Nothing. Trim on Nothing throws, and the
                ' Catch turns that into a message and -255.
                .TokskCd = PI_UriTnkArg.TOKSK_CD.Trim
                .TokskRm = PI_UriTnkArg.TOKSK_RM.Trim

                '///<掛け率>
                .TKA_KAKE_RATE = PI_UriTnkArg.TKA_KAKE_RATE
                '///<金額端数処理フラグ>
                .KNG_HSU_FL = PI_UriTnkArg.KNG_HSU_FL
                '///<単価取得（設定項目－標準単価）ここから>
                '   このタイミングで品マスタから取得可能な
                '   単価情報を取得して表示する。
                '///<単価取得（設定項目－標準単価）ここまで>
                iRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
                If iRet = 0 Then
                    '   掛け率適用要否　←　掛け率適用済み単価を表示可能とする
                    If gusrFK02_Hin.KAKERITU_YOUHI = genmKakerituYouhi.Need Then
                        m_FK08Info.IsUseTkaKakeRate = True
                    End If
                    '   売上単価（標準1〜4）
                    With m_FK08Info
                        With .Rows(rowId_Uri_Hanbai.URI_TNK1).TrkTnk
                            ' Master prices are stored without the rate and rounded with
                            ' KNG_HSU_FL. GetUriTnk_Hanbai instead applies the rate before
                            ' rounding.
                            .Kin = gusrFK02_Hin.URI_TNK1_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            ' Each master row copies the same dialog-level flag, so the six master
                            ' rows share one setting.
                            .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                            ' Master rows are selectable even when their price is 0.
                            .CanSelect = True
                        End With
                        With .Rows(rowId_Uri_Hanbai.URI_TNK2).TrkTnk
                            .Kin = gusrFK02_Hin.URI_TNK2_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                            .CanSelect = True
                        End With
                        With .Rows(rowId_Uri_Hanbai.URI_TNK3).TrkTnk
                            .Kin = gusrFK02_Hin.URI_TNK3_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                            .CanSelect = True
                        End With
                        With .Rows(rowId_Uri_Hanbai.URI_TNK4).TrkTnk
                            .Kin = gusrFK02_Hin.URI_TNK4_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                            .CanSelect = True
                        End With
                        '   標準原価単価
                        With .Rows(rowId_Uri_Hanbai.HGEN_TNK).TrkTnk
                            .Kin = gusrFK02_Hin.HGEN_TNK_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                            .CanSelect = True
                        End With
                        '   標準売上単価
                        With .Rows(rowId_Uri_Hanbai.HURI_TNK).TrkTnk
                            .Kin = gusrFK02_Hin.HURI_TNK_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                            .CanSelect = True
                        End With
                    End With

                    '   初期カーソル位置
                    Select Case PI_UriTnkArg.TKA_SYURUI
                        Case genmTokskTkaSyurui.HyojunUri
                            m_FK08Info.InitRowIdx = rowId_Uri_Hanbai.HURI_TNK
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        Case genmTokskTkaSyurui.UriTka1
                            m_FK08Info.InitRowIdx = rowId_Uri_Hanbai.URI_TNK1
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        Case genmTokskTkaSyurui.UriTka2
                            m_FK08Info.InitRowIdx = rowId_Uri_Hanbai.URI_TNK2
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        Case genmTokskTkaSyurui.UriTka3
                            m_FK08Info.InitRowIdx = rowId_Uri_Hanbai.URI_TNK3
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        Case genmTokskTkaSyurui.UriTka4
                            m_FK08Info.InitRowIdx = rowId_Uri_Hanbai.URI_TNK4
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        Case genmTokskTkaSyurui.UriGenTka
                            m_FK08Info.InitRowIdx = rowId_Uri_Hanbai.HGEN_TNK
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        ' An unlisted TKA_SYURUI keeps InitRowIdx 0 from Initialize, which is the
                        ' first sales price row.
                        Case Else

                    End Select

                ElseIf iRet = 15 Then
                    ' The text is shown by the Finally block. The dialog is never created, and the
                    ' return stays -255.
                    RtnMsg = "商品マスタに存在しない商品コードのため、" & vbCrLf _
                                & "単価計算ダイアログを表示できません。"
                    GoTo PROC_END
                Else
                    'エラーメッセージは表示しなくて問題なし
                    GoTo PROC_END
                End If
            End With

            '/------------------------------------------------------------------------------
            '/   得意先別品単価情報取得
            '/------------------------------------------------------------------------------
            If PI_UriTnkArg.TOKHIN_TANKA_KBN >= genmTokhinTankaKbn.TokHin Then
                iRet = Read_M54_TOKSK_HIN_TNK(PI_UriTnkArg.TOKSK_CD, _
                                              PI_HinCd, _
                                              TnkInfo, _
                                              RtnMsg)
                ' The read writes its error text into RtnMsg, and the Finally block displays
                ' it on any exit.
                If iRet = 0 Then
                    With m_FK08Info
                        With .Rows(rowId_Uri_Hanbai.T_H_TNK)
                            ' The row is shown and selectable even when the registered price
                            ' is 0.
                            .IsVisible = True
                            ' The customer row uses URI_TNK_NUKI only. The rental columns in the
                            ' same M54 row are ignored in the sales dialog.
                            .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI
                            .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            .TrkTnk.CanSelect = True
                        End With
                    End With

                    '   単価有の際、標準単価の代わりにカーソルを合わせる
                    With m_FK08Info
                        ' Only a non-zero price moves the cursor here. A zero keeps the
                        ' position chosen from TKA_SYURUI.
                        If TnkInfo.TRK_TNK_NUKI <> 0 Then
                            ' For example, a customer price of 900 moves the cursor from the row
                            ' chosen by TKA_SYURUI to index 6.
                            .InitRowIdx = rowId_Uri_Hanbai.T_H_TNK
                            .InitColIdx = FK08ColIdx.TrkTnk
                        End If
                    End With

                ElseIf iRet = 15 Then
                Else
                    'エラーメッセージは表示しなくて問題なし
                    GoTo PROC_END
                End If

                '---------------------------------------------------------------------------
                '   現場別品単価情報取得
                '---------------------------------------------------------------------------
                iRet = Read_M65_GENBA_HIN_TNK(PI_UriTnkArg.TOKSK_CD, _
                                              PI_UriTnkArg.GENBA_CD, _
                                              PI_HinCd, _
                                              TnkInfo, _
                                              RtnMsg)
                ' The site price is read after the customer price. When both are non-zero, the
                ' site price ends up with the initial cursor.
                If iRet = 0 Then
                    ' The M65 read cleared TnkInfo before querying, so only site values are read
                    ' here.
                    With m_FK08Info
                        With .Rows(rowId_Uri_Hanbai.GENBA_H_TNK)
                            .IsVisible = True
                            .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI
                            .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                            .TrkTnk.CanSelect = True
                        End With
                    End With

                    '   単価有の際、標準単価の代わりにカーソルを合わせる
                    With m_FK08Info
                        ' With a customer price of 900 and a site price of 850, the cursor ends on
                        ' index 7. With 900 and a site price of 0, it stays on index 6.
                        If TnkInfo.TRK_TNK_NUKI <> 0 Then
                            .InitRowIdx = rowId_Uri_Hanbai.GENBA_H_TNK
                            .InitColIdx = FK08ColIdx.TrkTnk
                        End If
                    End With

                ElseIf iRet = 15 Then
                Else
                    '//処理なし
                    'エラーメッセージは表示しなくて問題なし
                    GoTo PROC_END
                End If
            End If

            With m_FK08Info
                ' gusrFK02_Hin still holds the row read at the start, since the M54 and M65
                ' reads do not touch it. The loss price row is filled whatever
                ' TOKHIN_TANKA_KBN says.
                .Rows(rowId_Uri_Hanbai.MESSON_TNK).TrkTnk.Kin = gusrFK02_Hin.MESSON_TNK_NUKI
                ' Rounded the same way as the master rows, and the rate is not applied.
                .Rows(rowId_Uri_Hanbai.MESSON_TNK).TrkTnk.Kin = Com07_RoundDecimal(.Rows(rowId_Uri_Hanbai.MESSON_TNK).TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                ' Selectable even when MESSON_TNK_NUKI is 0.
                .Rows(rowId_Uri_Hanbai.MESSON_TNK).TrkTnk.CanSelect = True

                ' Checked last, so for the Messon category the loss price row gets the cursor
                ' even over a non-zero customer or site price.
                If PI_HinSyuBnr = genmHinSyuBnr.Messon Then
                    .InitRowIdx = rowId_Uri_Hanbai.MESSON_TNK
                    .InitColIdx = FK08ColIdx.TrkTnk
                End If
            End With

            '   メッセージ無表示
            '/------------------------------------------------------------------------------
            '/   初期化チェック
            '/------------------------------------------------------------------------------
            dlg = New FRM_FK08
            ' A dialog that is already Abort after construction is not shown. RtnCd stays -255
            ' and no message is set.
            If dlg.DialogResult = System.Windows.Forms.DialogResult.Abort Then
                GoTo PROC_END
            End If

            '/------------------------------------------------------------------------------
            '/   ダイアログ表示
            '/------------------------------------------------------------------------------

            dlg.ShowDialog(PI_OwnerForm)
            ' Disposed and cleared here, so the Finally block does not dispose it a second
            ' time.
            dlg.Dispose()
            dlg = Nothing

            '
            '/------------------------------------------------------------------------------
            '/   単価取得
            '/------------------------------------------------------------------------------
            If m_FK08Info.IsSelected = True Then
                'ダイアログ上で有効な値が選択された
                RtnCd = 0
                ' SelectedTnk is returned exactly as the dialog left it. No rate or rounding
                ' is applied here.
                PO_UriTnk = m_FK08Info.SelectedTnk
            Else
                'ダイアログ上で有効な値が選択されずダイアログが閉じられた
                RtnCd = 100
            End If

            '処理成功
            GoTo PROC_END

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            RtnMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            ' Covers exits by exception or by GoTo after construction. Errors from Dispose are
            ' swallowed, so the message below is still shown.
            If Not dlg Is Nothing Then
                Try
                    dlg.Dispose()
                    dlg = Nothing
                Catch ex As Exception
                End Try
            End If
            'メッセージ有のときにメッセージ出力
            If RtnMsg <> "" Then
                ' Shown once per call, after the dialog object has been disposed.
                MessageBox.Show(RtnMsg, C_MODULE_NAME, _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
PROC_END:
        ShowUriTnkBox_Hanbai = RtnCd

    End Function

    '**********************************************************************************
    '　機能：単価計算ダイアログを表示する
    '　引数：（I)PI_OwnerForm  :
    '　　　：（I)PI_UriTnkArg  :
    '　　　：（I)PI_HinCd      :
    '　　　：（O)PO_UriTnk     :
    '　戻値：0      :正常
    '　　　：0以外  :エラー
    '　備考：戻り値0の時に金額が取得できます。ダイアログ上で有効な値が選択されていなかった場合、
    '　　　：0以外が返却されます。
    '**********************************************************************************
    Public Function ShowUriTnkBox_Rental(ByRef PI_OwnerForm As Form, _
                                 ByVal PI_UriTnkArg As gtypFK08UriTnkArg, _
                                 ByVal PI_HinCd As String, _
                                 ByVal PI_HinSyuBnr As genmHinSyuBnr, _
                                 ByRef PO_UriTnk As Decimal, _
                                 Optional ByVal PI_KihonFl As Boolean = False) As Integer

        ' Same return codes as ShowUriTnkBox_Hanbai. PI_HinSyuBnr picks both the row layout
        ' and the master columns. PI_KihonFl only matters for SystemUse.
        Dim RtnCd As Integer = -255
        Dim RtnMsg As String = ""
        Dim iRet As Integer
        ' Reused by the M65 and M54 reads, in that order. Each clears it before querying.
        Dim TnkInfo As typMstTnk

        ' Declared before the Try so Finally can dispose it on an early exit.
        Dim dlg As FRM_FK08 = Nothing
        Try
            '/------------------------------------------------------------------------------
            '/   パラメータ初期化
            '/------------------------------------------------------------------------------
            PO_UriTnk = 0

            '/------------------------------------------------------------------------------
            '/   単価計算ダイアログ設定構造体設定
            '/------------------------------------------------------------------------------
            '
            '///<単価タイプ、得意先>
            With m_FK08Info
                ' The layout chosen here must match the rowId enum used below: Rental for the
                ' three rental groups, and Kihon or Hosyo for SystemUse. Kihon and Hosyo have
                ' no standard-cost row, so their indexes differ from Rental from HURI_TNK on.
                Select Case PI_HinSyuBnr
                    ' All three day-based categories build the same rental array as the other
                    ' rental types. Only TnkType differs.
                    Case genmHinSyuBnr.Rent_Uri, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                        .Initialize(FK08TnkType.Uri_Rental_Hi)
                        Exit Select
                    Case genmHinSyuBnr.Rent_TukigimeOnly, genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                        .Initialize(FK08TnkType.Uri_Rental_Tuki)
                        Exit Select
                    Case genmHinSyuBnr.SystemUse
                        ' PI_KihonFl defaults to False, so a caller that omits it gets the
                        ' guarantee layout and the HOSYO columns for SystemUse.
                        If PI_KihonFl = True Then
                            .Initialize(FK08TnkType.Uri_Kihon)
                        Else
                            .Initialize(FK08TnkType.Uri_Hosyo)
                        End If
                        Exit Select
                    Case genmHinSyuBnr.Rent_Ikkatu
                        .Initialize(FK08TnkType.Uri_Rental_Ikkatu)
                        Exit Select
                    Case Else
                End Select

                ' Runs after Initialize, so these values replace the empty strings it set.
                .TokskCd = PI_UriTnkArg.TOKSK_CD.Trim
                .TokskRm = PI_UriTnkArg.TOKSK_RM.Trim

                '///<掛け率>
                .TKA_KAKE_RATE = PI_UriTnkArg.TKA_KAKE_RATE_RENT
                '///<金額端数処理フラグ>
                .KNG_HSU_FL = PI_UriTnkArg.KNG_HSU_FL
                '///<単価取得（設定項目－標準単価）ここから>
                '   このタイミングで品マスタから取得可能な
                '   単価情報を取得して表示する。
                '///<単価取得（設定項目－標準単価）ここまで>
                iRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
                If iRet = 0 Then
                    '   掛け率適用要否　←　掛け率適用済み単価を表示可能とする
                    If gusrFK02_Hin.KAKERITU_YOUHI = genmKakerituYouhi.Need Then
                        ' Only Need sets the flag, the same test GetUriTnk_Rental uses to decide
                        ' on its rate.
                        m_FK08Info.IsUseTkaKakeRate = True
                    End If
                    '   売上単価（標準1〜4）
                    Select Case PI_HinSyuBnr
                        ' Each category group fills the same six rental rows from its own
                        ' master columns (RENT, HI or TUKI), rounded and without the rate.
                        Case genmHinSyuBnr.Rent_Ikkatu '20240926
                            With m_FK08Info
                                With .Rows(rowId_Uri_Rental.URI_TNK1).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK1_NUKI_RENT
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK2).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK2_NUKI_RENT
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK3).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK3_NUKI_RENT
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK4).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK4_NUKI_RENT
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                '   標準原価単価
                                With .Rows(rowId_Uri_Rental.HGEN_TNK).TrkTnk
                                    ' Index 4 of the rental layout. The RENT cost column is shown
                                    ' and selectable here, like the other master prices.
                                    .Kin = gusrFK02_Hin.HGEN_TNK_NUKI_RENT
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                '   標準売上単価
                                With .Rows(rowId_Uri_Rental.HURI_TNK).TrkTnk
                                    .Kin = gusrFK02_Hin.HURI_TNK_NUKI_RENT
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With

                                '   初期カーソル位置
                                Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                    Case genmTokskTkaSyurui.HyojunUri
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.HURI_TNK
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka1
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK1
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka2
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK2
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka3
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK3
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka4
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK4
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case Else
                                        ' An unlisted TKA_SYURUI_RENT starts on the standard sales
                                        ' price row.
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.HURI_TNK
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                End Select
                            End With
                            Exit Select
                        ' Same six rows as Rent_Ikkatu, filled from the HI columns and rounded the
                        ' same way.
                        Case genmHinSyuBnr.Rent_Uri, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                            With m_FK08Info
                                With .Rows(rowId_Uri_Rental.URI_TNK1).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK1_NUKI_HI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK2).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK2_NUKI_HI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK3).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK3_NUKI_HI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK4).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK4_NUKI_HI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                '   標準原価単価
                                With .Rows(rowId_Uri_Rental.HGEN_TNK).TrkTnk
                                    .Kin = gusrFK02_Hin.HGEN_TNK_NUKI_HI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                '   標準売上単価
                                With .Rows(rowId_Uri_Rental.HURI_TNK).TrkTnk
                                    .Kin = gusrFK02_Hin.HURI_TNK_NUKI_HI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With

                                '   初期カーソル位置
                                Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                    Case genmTokskTkaSyurui.HyojunUri
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.HURI_TNK
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka1
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK1
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka2
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK2
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka3
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK3
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka4
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK4
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case Else
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.HURI_TNK
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                End Select
                            End With
                            Exit Select
                        ' Same six rows, filled from the TUKI columns.
                        Case genmHinSyuBnr.Rent_TukigimeOnly, genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                            With m_FK08Info
                                With .Rows(rowId_Uri_Rental.URI_TNK1).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK1_NUKI_TUKI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK2).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK2_NUKI_TUKI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK3).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK3_NUKI_TUKI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                With .Rows(rowId_Uri_Rental.URI_TNK4).TrkTnk
                                    .Kin = gusrFK02_Hin.URI_TNK4_NUKI_TUKI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                '   標準原価単価
                                With .Rows(rowId_Uri_Rental.HGEN_TNK).TrkTnk
                                    .Kin = gusrFK02_Hin.HGEN_TNK_NUKI_TUKI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With
                                '   標準売上単価
                                With .Rows(rowId_Uri_Rental.HURI_TNK).TrkTnk
                                    .Kin = gusrFK02_Hin.HURI_TNK_NUKI_TUKI
                                    .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                    .CanSelect = True
                                End With

                                '   初期カーソル位置
                                Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                    Case genmTokskTkaSyurui.HyojunUri
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.HURI_TNK
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka1
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK1
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka2
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK2
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka3
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK3
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case genmTokskTkaSyurui.UriTka4
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.URI_TNK4
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                        Exit Select
                                    Case Else
                                        m_FK08Info.InitRowIdx = rowId_Uri_Rental.HURI_TNK
                                        m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                End Select
                            End With
                            Exit Select
                        ' SystemUse has only five master rows, because the basic and guarantee
                        ' layouts have no standard-cost price.
                        Case genmHinSyuBnr.SystemUse
                            ' The same flag chose the layout above and picks the columns here, so
                            ' the rows written always exist in the array.
                            If PI_KihonFl = True Then
                                With m_FK08Info
                                    With .Rows(rowId_Uri_Kihon.URI_TNK1).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK1_NUKI_KIHON
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    With .Rows(rowId_Uri_Kihon.URI_TNK2).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK2_NUKI_KIHON
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    With .Rows(rowId_Uri_Kihon.URI_TNK3).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK3_NUKI_KIHON
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    With .Rows(rowId_Uri_Kihon.URI_TNK4).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK4_NUKI_KIHON
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    '   標準売上単価
                                    With .Rows(rowId_Uri_Kihon.HURI_TNK).TrkTnk
                                        .Kin = gusrFK02_Hin.HURI_TNK_NUKI_KIHON
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With

                                    '   初期カーソル位置
                                    Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                        Case genmTokskTkaSyurui.HyojunUri
                                            m_FK08Info.InitRowIdx = rowId_Uri_Kihon.HURI_TNK
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka1
                                            m_FK08Info.InitRowIdx = rowId_Uri_Kihon.URI_TNK1
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka2
                                            m_FK08Info.InitRowIdx = rowId_Uri_Kihon.URI_TNK2
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka3
                                            m_FK08Info.InitRowIdx = rowId_Uri_Kihon.URI_TNK3
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka4
                                            m_FK08Info.InitRowIdx = rowId_Uri_Kihon.URI_TNK4
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case Else
                                            m_FK08Info.InitRowIdx = rowId_Uri_Kihon.HURI_TNK
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                    End Select
                                End With
                            Else
                                ' Guarantee branch: the HOSYO columns, indexed with
                                ' rowId_Uri_Hosyo.
                                With m_FK08Info
                                    With .Rows(rowId_Uri_Hosyo.URI_TNK1).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK1_NUKI_HOSYO
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    With .Rows(rowId_Uri_Hosyo.URI_TNK2).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK2_NUKI_HOSYO
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    With .Rows(rowId_Uri_Hosyo.URI_TNK3).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK3_NUKI_HOSYO
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    With .Rows(rowId_Uri_Hosyo.URI_TNK4).TrkTnk
                                        .Kin = gusrFK02_Hin.URI_TNK4_NUKI_HOSYO
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With
                                    '   標準売上単価
                                    With .Rows(rowId_Uri_Hosyo.HURI_TNK).TrkTnk
                                        .Kin = gusrFK02_Hin.HURI_TNK_NUKI_HOSYO
                                        .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .IsUseTkaKakeRate = m_FK08Info.IsUseTkaKakeRate
                                        .CanSelect = True
                                    End With

                                    '   初期カーソル位置
                                    Select Case PI_UriTnkArg.TKA_SYURUI_RENT
                                        Case genmTokskTkaSyurui.HyojunUri
                                            m_FK08Info.InitRowIdx = rowId_Uri_Hosyo.HURI_TNK
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka1
                                            m_FK08Info.InitRowIdx = rowId_Uri_Hosyo.URI_TNK1
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka2
                                            m_FK08Info.InitRowIdx = rowId_Uri_Hosyo.URI_TNK2
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka3
                                            m_FK08Info.InitRowIdx = rowId_Uri_Hosyo.URI_TNK3
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case genmTokskTkaSyurui.UriTka4
                                            m_FK08Info.InitRowIdx = rowId_Uri_Hosyo.URI_TNK4
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                            Exit Select
                                        Case Else
                                            m_FK08Info.InitRowIdx = rowId_Uri_Hosyo.HURI_TNK
                                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                                    End Select
                                End With
                            End If
                            Exit Select
                        Case Else
                    End Select
                ElseIf iRet = 15 Then
                    ' Only a missing item produces a message. Other master read failures
                    ' return -255 without one.
                    RtnMsg = "商品マスタに存在しない商品コードのため、" & vbCrLf _
                                & "単価計算ダイアログを表示できません。"
                    ' The missing-item message is shown by Finally, and no dialog is created.
                    GoTo PROC_END
                Else
                    'エラーメッセージは表示しなくて問題なし
                    GoTo PROC_END
                End If
            End With

            '   メッセージ無表示
            '/------------------------------------------------------------------------------
            '   現場別品単価情報取得
            '------------------------------------------------------------------------------
            Dim w_InitRowHin As Integer = m_FK08Info.InitRowIdx
            ' w_InitRowHin, taken just above, holds the cursor chosen from TKA_SYURUI_RENT before
            ' any site or customer price can move it.
            iRet = Read_M65_GENBA_HIN_TNK(PI_UriTnkArg.TOKSK_CD, _
                                          PI_UriTnkArg.GENBA_CD, _
                                          PI_HinCd, _
                                          TnkInfo, _
                                          RtnMsg)
            ' Unlike the sales dialog, the site price is read whatever TOKHIN_TANKA_KBN says,
            ' and it is read before the customer price.
            If iRet = 0 Then
                ' The category picks both the TnkInfo column and the rowId enum, in line with the
                ' layout built earlier.
                With m_FK08Info
                    Select Case PI_HinSyuBnr
                        Case genmHinSyuBnr.Rent_Ikkatu
                            With .Rows(rowId_Uri_Rental.GENBA_H_TNK)
                                .IsVisible = True
                                .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_RENT
                                .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                .TrkTnk.CanSelect = True
                            End With
                            ' Only a non-zero site price moves the cursor. A registered zero
                            ' is shown but leaves the cursor on the master row.
                            If TnkInfo.TRK_TNK_NUKI_RENT <> 0 Then
                                .InitRowIdx = rowId_Uri_Rental.GENBA_H_TNK
                                .InitColIdx = FK08ColIdx.TrkTnk
                            End If
                            Exit Select
                        Case genmHinSyuBnr.Rent_Uri, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                            With .Rows(rowId_Uri_Rental.GENBA_H_TNK)
                                .IsVisible = True
                                .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_HI
                                .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                .TrkTnk.CanSelect = True
                            End With
                            ' For example, a site HI price of 400 moves the cursor to index 7,
                            ' while a registered 0 leaves it on the master row.
                            If TnkInfo.TRK_TNK_NUKI_HI <> 0 Then
                                .InitRowIdx = rowId_Uri_Rental.GENBA_H_TNK
                                .InitColIdx = FK08ColIdx.TrkTnk
                            End If
                            Exit Select
                        Case genmHinSyuBnr.Rent_TukigimeOnly, genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                            With .Rows(rowId_Uri_Rental.GENBA_H_TNK)
                                .IsVisible = True
                                .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_TUKI
                                .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                .TrkTnk.CanSelect = True
                            End With
                            If TnkInfo.TRK_TNK_NUKI_TUKI <> 0 Then
                                .InitRowIdx = rowId_Uri_Rental.GENBA_H_TNK
                                .InitColIdx = FK08ColIdx.TrkTnk
                            End If
                            Exit Select
                        Case genmHinSyuBnr.SystemUse
                            If PI_KihonFl = True Then
                                With .Rows(rowId_Uri_Kihon.GENBA_H_TNK)
                                    .IsVisible = True
                                    .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_KIHON
                                    .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .TrkTnk.CanSelect = True
                                End With
                                ' In the basic layout the site row is index 6, so the cursor moves
                                ' to 6 here rather than 7.
                                If TnkInfo.TRK_TNK_NUKI_KIHON <> 0 Then
                                    .InitRowIdx = rowId_Uri_Kihon.GENBA_H_TNK
                                    .InitColIdx = FK08ColIdx.TrkTnk
                                End If
                            Else
                                With .Rows(rowId_Uri_Hosyo.GENBA_H_TNK)
                                    .IsVisible = True
                                    .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_HOSYO
                                    .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .TrkTnk.CanSelect = True
                                End With
                                If TnkInfo.TRK_TNK_NUKI_HOSYO <> 0 Then
                                    .InitRowIdx = rowId_Uri_Hosyo.GENBA_H_TNK
                                    .InitColIdx = FK08ColIdx.TrkTnk
                                End If
                            End If
                            Exit Select
                        Case Else
                            '//処理なし
                    End Select
                End With
            ElseIf iRet = 15 Then
            Else
                '//処理なし
                'エラーメッセージは表示しなくて問題なし
                GoTo PROC_END
            End If

            ' Equal to w_InitRowHin unless a non-zero site price moved the cursor to the site row.
            Dim w_InitRowGenba As Integer = m_FK08Info.InitRowIdx
            '------------------------------------------------------------------------------
            '   得意先別品単価情報取得
            '------------------------------------------------------------------------------
            If PI_UriTnkArg.TOKHIN_TANKA_KBN >= genmTokhinTankaKbn.TokHin Then
                ' The customer price is read after the site price. A non-zero site price keeps
                ' the initial cursor (restored below), as in GetUriTnk_Rental.
                iRet = Read_M54_TOKSK_HIN_TNK(PI_UriTnkArg.TOKSK_CD, _
                                              PI_HinCd, _
                                              TnkInfo, _
                                              RtnMsg)
                ' The read writes its error text into RtnMsg. A failure here returns -255 and
                ' the Finally block shows that text.
                If iRet = 0 Then
                    ' Reached only when an M54 row exists, and the row is shown even for a zero
                    ' price.
                    With m_FK08Info
                        Select Case PI_HinSyuBnr
                            Case genmHinSyuBnr.Rent_Ikkatu
                                With .Rows(rowId_Uri_Rental.T_H_TNK)
                                    .IsVisible = True
                                    .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_RENT
                                    .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .TrkTnk.CanSelect = True
                                End With
                                ' A non-zero customer price moves the cursor here for now. The
                                ' restore step below can still move it back to the site row.
                                If TnkInfo.TRK_TNK_NUKI_RENT <> 0 Then
                                    .InitRowIdx = rowId_Uri_Rental.T_H_TNK
                                    .InitColIdx = FK08ColIdx.TrkTnk
                                End If
                                Exit Select
                            Case genmHinSyuBnr.Rent_Uri, genmHinSyuBnr.Rent_HigimeIkkatu, genmHinSyuBnr.Rent_Higime
                                With .Rows(rowId_Uri_Rental.T_H_TNK)
                                    .IsVisible = True
                                    .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_HI
                                    .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .TrkTnk.CanSelect = True
                                End With
                                If TnkInfo.TRK_TNK_NUKI_HI <> 0 Then
                                    .InitRowIdx = rowId_Uri_Rental.T_H_TNK
                                    .InitColIdx = FK08ColIdx.TrkTnk
                                End If
                                Exit Select
                            Case genmHinSyuBnr.Rent_TukigimeOnly, genmHinSyuBnr.Rent_TukigimeHiwariNew, genmHinSyuBnr.Rent_TukigimeKirikae
                                With .Rows(rowId_Uri_Rental.T_H_TNK)
                                    .IsVisible = True
                                    .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_TUKI
                                    .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                    .TrkTnk.CanSelect = True
                                End With
                                If TnkInfo.TRK_TNK_NUKI_TUKI <> 0 Then
                                    .InitRowIdx = rowId_Uri_Rental.T_H_TNK
                                    .InitColIdx = FK08ColIdx.TrkTnk
                                End If
                                Exit Select
                            Case genmHinSyuBnr.SystemUse
                                If PI_KihonFl = True Then
                                    With .Rows(rowId_Uri_Kihon.T_H_TNK)
                                        .IsVisible = True
                                        .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_KIHON
                                        .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .TrkTnk.CanSelect = True
                                    End With
                                    ' In the basic layout the customer row is index 5.
                                    If TnkInfo.TRK_TNK_NUKI_KIHON <> 0 Then
                                        .InitRowIdx = rowId_Uri_Kihon.T_H_TNK
                                        .InitColIdx = FK08ColIdx.TrkTnk
                                    End If
                                Else
                                    With .Rows(rowId_Uri_Hosyo.T_H_TNK)
                                        .IsVisible = True
                                        .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI_HOSYO
                                        .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_UriTnkArg.KNG_HSU_FL, False)
                                        .TrkTnk.CanSelect = True
                                    End With
                                    If TnkInfo.TRK_TNK_NUKI_HOSYO <> 0 Then
                                        .InitRowIdx = rowId_Uri_Hosyo.T_H_TNK
                                        .InitColIdx = FK08ColIdx.TrkTnk
                                    End If
                                End If
                                Exit Select
                            Case Else
                                '//処理なし
                        End Select
                    End With
                ElseIf iRet = 15 Then
                Else
                    'エラーメッセージは表示しなくて問題なし
                    GoTo PROC_END
                End If
            End If
            ' Worked cases for the rental layout. Master row 5, site 0 and customer 900 leave both
            ' snapshots at 5, so the customer row 6 keeps the cursor. Site 850 and customer 900
            ' give w_InitRowGenba 7, so the cursor returns to 7.
            If w_InitRowGenba <> w_InitRowHin Then m_FK08Info.InitRowIdx = w_InitRowGenba    '現場別単価を優先

            '/------------------------------------------------------------------------------
            '/   初期化チェック
            '/------------------------------------------------------------------------------
            dlg = New FRM_FK08
            ' A dialog that is already Abort after construction is not shown. RtnCd stays
            ' -255.
            If dlg.DialogResult = System.Windows.Forms.DialogResult.Abort Then
                GoTo PROC_END
            End If

            '/------------------------------------------------------------------------------
            '/   ダイアログ表示
            '/------------------------------------------------------------------------------

            dlg.ShowDialog(PI_OwnerForm)
            ' Disposed and cleared here, so the Finally block does not dispose it again.
            dlg.Dispose()
            dlg = Nothing

            '
            '/------------------------------------------------------------------------------
            '/   単価取得
            '/------------------------------------------------------------------------------
            If m_FK08Info.IsSelected = True Then
                'ダイアログ上で有効な値が選択された
                RtnCd = 0
                ' SelectedTnk is passed through unchanged. No rate or rounding is applied
                ' here.
                PO_UriTnk = m_FK08Info.SelectedTnk
            Else
                'ダイアログ上で有効な値が選択されずダイアログが閉じられた
                RtnCd = 100
            End If

            '処理成功
            GoTo PROC_END

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            RtnMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            If Not dlg Is Nothing Then
                Try
                    dlg.Dispose()
                    dlg = Nothing
                Catch ex As Exception
                End Try
            End If
            'メッセージ有のときにメッセージ出力
            If RtnMsg <> "" Then
                MessageBox.Show(RtnMsg, C_MODULE_NAME, _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
PROC_END:
        ShowUriTnkBox_Rental = RtnCd

    End Function


#Region "仕入関連"
    '**********************************************************************************
    '　機能：登録されている仕入単価を取得する
    '　引数：（I）PI_SirTnkArg        :単価取得パラメータ
    '　　　：（I）PI_HinCd            :品コード
    '　　　：（O）PO_SirTnk           :取得した単価
    '　戻値：0      :正常
    '　　　：0以外  :エラー
    '　備考：正常終了時、PO_SirTnkには求めた単価の値が設定されます。
    '　　　：単価取得処理では、以下の順で単価を取得する。
    '　　　：（１）仕入先商品単価（仕入先別）マスタから取得  … PI_SirTnkArg.SIRHIN_TANKA_KBN見る
    '　　　：（２）商品マスタから取得   … PI_SirTnkArg.TKA_SYURUIの設定による（掛け率設定有）
    '　　　：（３）ゼロを返却
    '**********************************************************************************
    Public Function GetSirTnk(ByVal PI_SirTnkArg As gtypFK08SirTnkArg, _
                              ByVal PI_HinCd As String, _
                              ByRef PO_SirTnk As Decimal, _
                              Optional ByVal PI_KakerituYouhi As genmKakerituYouhi = genmKakerituYouhi.NotNeed) _
                              As Integer

        ' Returns 0 on success, including when the item is missing from the master (price 0),
        ' and -255 on a read error or exception. Only the master price takes the rate.
        Dim tmpRet As Integer
        ' Stays -255 unless the success assignment is reached.
        Dim RtnCd As Integer = -255
        Dim RtnMsg As String = ""

        Dim iRet As Integer
        Dim TnkInfo As typMstTnk
        ' Stays 100 unless the rate applies, so price × 100 / 100 returns the master price
        ' unchanged.
        Dim iKakeRatio As Integer = 100
        ' Starts True. The PI_KakerituYouhi check below turns it off for NotNeed, which is also
        ' the optional default.
        Dim UseKakeRatio As Boolean = True
        Dim IsTnkKakeTaisyou As Boolean = False
        ' Stays False on the PI_KakerituYouhi path, so the master step below reads the item master
        ' itself.
        Dim IsReadedHinMst As Boolean = False
        Dim sirTnk As Decimal = 0

        Try
            '---------------------------------------------------------------------------
            '   パラメータ初期化
            '---------------------------------------------------------------------------
            PO_SirTnk = 0

            '---------------------------------------------------------------------------
            '   掛け率適用要否の取得
            '---------------------------------------------------------------------------
            If IsNothing(PI_KakerituYouhi) = True Then
                tmpRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
                If tmpRet = 0 Then
                    If gusrFK02_Hin.KAKERITU_YOUHI = genmKakerituYouhi.NotNeed Then
                        UseKakeRatio = False
                    End If
                End If
                IsReadedHinMst = True
            Else
                ' With the default NotNeed the rate stays at 100. Callers pass any other value
                ' to have TKA_KAKE_RATE applied.
                If PI_KakerituYouhi = genmKakerituYouhi.NotNeed Then
                    UseKakeRatio = False
                End If
            End If
            '---------------------------------------------------------------------------
            '   掛け率適用要否
            '---------------------------------------------------------------------------
            If UseKakeRatio = True Then
                ' For example, a caller passing Need with TKA_KAKE_RATE 110 gets master prices ×
                ' 110 / 100. The supplier price is not multiplied.
                iKakeRatio = PI_SirTnkArg.TKA_KAKE_RATE
            End If

            '---------------------------------------------------------------------------
            '   仕入先商品単価情報取得
            '---------------------------------------------------------------------------
            If PI_SirTnkArg.SIRHIN_TANKA_KBN >= genmSirhinTankaKbn.SirHin Then
                iRet = Read_M55_SIRSK_HIN_TNK(PI_SirTnkArg.SIRSK_CD, PI_HinCd, TnkInfo, RtnMsg)
                If iRet = 0 Then
                    ' The registered supplier price is used as it is, without the rate. A
                    ' registered 0 ends the search at 0.
                    sirTnk = TnkInfo.TRK_TNK_NUKI
                    IsTnkKakeTaisyou = True
                ElseIf iRet = 15 Then
                    '処理なし
                Else
                    ' A supplier read error returns -255, and the M55 error text is shown by
                    ' Finally.
                    GoTo PROC_END
                End If
            End If

            '---------------------------------------------------------------------------
            '   品マスタ情報取得
            '---------------------------------------------------------------------------
            If IsTnkKakeTaisyou = False Then
                ' The only item master read on the PI_KakerituYouhi path. It runs only when no
                ' supplier price was found.
                If IsReadedHinMst = False Then
                    tmpRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
                End If
                If tmpRet = 0 Then
                    ' Worked example: HSIR_TNK_NUKI 800 at a rate of 110 gives 800 × 110 / 100
                    ' = 880. A TKA_SYURUI outside these three cases leaves 0.
                    Select Case PI_SirTnkArg.TKA_SYURUI
                        Case genmSirskTkaSyurui.HyojunUri
                            sirTnk = (gusrFK02_Hin.HURI_TNK_NUKI * iKakeRatio) / 100
                        Case genmSirskTkaSyurui.HyojunSir
                            sirTnk = (gusrFK02_Hin.HSIR_TNK_NUKI * iKakeRatio) / 100
                        Case genmSirskTkaSyurui.HyojunGenka
                            sirTnk = (gusrFK02_Hin.HGEN_TNK_NUKI * iKakeRatio) / 100
                    End Select
                    IsTnkKakeTaisyou = True
                ElseIf tmpRet = 15 Then
                    ' An item missing from the master is not an error: the price is 0 and the
                    ' call returns 0.
                    sirTnk = 0
                    IsTnkKakeTaisyou = True
                Else
                    ' Other master read results return -255. RtnMsg is empty here, so no message
                    ' appears.
                    GoTo PROC_END
                End If
            End If
            '---------------------------------------------------------------------------
            '   金額端数処理
            '---------------------------------------------------------------------------
            sirTnk = Com07_RoundDecimal(sirTnk, gKetaTANKA_SYOSU_DISP, PI_SirTnkArg.KNG_HSU_FL, False)
            ' The supplier price and the rated master price both pass through the same
            ' KNG_HSU_FL rounding first.
            PO_SirTnk = sirTnk

            '処理成功
            RtnCd = 0
            GoTo PROC_END

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            RtnMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            'メッセージ有のときにメッセージ出力
            If RtnMsg <> "" Then
                MessageBox.Show(RtnMsg, C_MODULE_NAME, _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
PROC_END:
        ' Returns -255 on every path except the success assignment.
        GetSirTnk = RtnCd

    End Function

    '**********************************************************************************
    '　機能：単価計算ダイアログを表示する
    '　引数：（I)PI_OwnerForm  :
    '　　　：（I)PI_SirTnkArg  :
    '　　　：（I)PI_HinCd      :
    '　　　：（O)PO_SirTnk     :
    '　戻値：0      :正常
    '　　　：0以外  :エラー
    '　備考：戻り値0の時に金額が取得できます。ダイアログ上で有効な値が選択されていなかった場合、
    '　　　：0以外が返却されます。
    '**********************************************************************************
    Public Function ShowSirTnkBox(ByRef PI_OwnerForm As Form, _
                                  ByVal PI_SirTnkArg As gtypFK08SirTnkArg, _
                                  ByVal PI_HinCd As String, _
                                  ByRef PO_SirTnk As Decimal) As Integer

        ' Returns 0 with the chosen price, or 100 when no value was selected. Returns -255 on
        ' a read failure, an Abort dialog or an exception.
        Dim RtnCd As Integer = -255
        Dim RtnMsg As String = ""
        Dim iRet As Integer
        ' Used only for the M55 supplier read.
        Dim TnkInfo As typMstTnk
        ' This value is constant True. The purchase rows always carry IsUseTkaKakeRate True,
        ' while m_FK08Info.IsUseTkaKakeRate follows the item's KAKERITU_YOUHI.
        Dim IsSirKakeTaisyou As Boolean = True

        ' Declared before the Try so Finally can dispose it on an early exit.
        Dim dlg As FRM_FK08 = Nothing
        Try
            '/------------------------------------------------------------------------------
            '/   パラメータ初期化
            '/------------------------------------------------------------------------------
            PO_SirTnk = 0

            '/------------------------------------------------------------------------------
            '/   単価計算ダイアログ設定構造体設定
            '/------------------------------------------------------------------------------
            '
            '///<単価タイプ>
            With m_FK08Info
                ' No supplier code or name is passed, so TokskCd and TokskRm stay empty from
                ' Initialize.
                .Initialize(FK08TnkType.Sir)
                '///<掛け率>
                .TKA_KAKE_RATE = PI_SirTnkArg.TKA_KAKE_RATE
                '///<金額端数処理フラグ>
                .KNG_HSU_FL = PI_SirTnkArg.KNG_HSU_FL
                '///<単価取得（設定項目－標準単価）ここから>
                '   このタイミングで品マスタから取得可能な
                '   単価情報を取得して表示する。
                '///<単価取得（設定項目－標準単価）ここまで>
                iRet = FK02_Search_Hin(PI_HinCd, False, Nothing, FK02Siyokbn.SiyoAll)
                If iRet = 0 Then
                    '   掛け率適用要否　←　掛け率適用済み単価を表示可能とする
                    If gusrFK02_Hin.KAKERITU_YOUHI = genmKakerituYouhi.Need Then
                        m_FK08Info.IsUseTkaKakeRate = True
                    End If
                    '   標準仕入価格
                    With m_FK08Info
                        '   標準売上単価
                        With .Rows(rowId_Sir.HURI_TNK).TrkTnk
                            ' Index 0, which is also the default cursor row of this layout.
                            .Kin = gusrFK02_Hin.HURI_TNK_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_SirTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = IsSirKakeTaisyou
                            .CanSelect = True
                        End With
                        '   標準仕入価格
                        With .Rows(rowId_Sir.HSIR_TNK).TrkTnk
                            .Kin = gusrFK02_Hin.HSIR_TNK_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_SirTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = IsSirKakeTaisyou
                            .CanSelect = True
                        End With
                        '   標準原価単価
                        With .Rows(rowId_Sir.HGEN_TNK).TrkTnk
                            .Kin = gusrFK02_Hin.HGEN_TNK_NUKI
                            .Kin = Com07_RoundDecimal(.Kin, gKetaTANKA_SYOSU_DISP, PI_SirTnkArg.KNG_HSU_FL, False)
                            .IsUseTkaKakeRate = IsSirKakeTaisyou
                            .CanSelect = True
                        End With

                    End With

                    '   初期カーソル位置
                    Select Case PI_SirTnkArg.TKA_SYURUI
                        Case genmSirskTkaSyurui.HyojunUri
                            m_FK08Info.InitRowIdx = rowId_Sir.HURI_TNK
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        Case genmSirskTkaSyurui.HyojunSir
                            m_FK08Info.InitRowIdx = rowId_Sir.HSIR_TNK
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk
                            Exit Select
                        Case genmSirskTkaSyurui.HyojunGenka
                            m_FK08Info.InitRowIdx = rowId_Sir.HGEN_TNK
                            m_FK08Info.InitColIdx = FK08ColIdx.TrkTnk

                    End Select

                ElseIf iRet = 15 Then
                    ' The text is shown by Finally, and no dialog is created.
                    RtnMsg = "商品マスタに存在しない商品コードのため、" & vbCrLf _
                                & "単価計算ダイアログを表示できません。"
                    GoTo PROC_END

                Else
                    'エラーメッセージは表示しなくて問題なし
                    GoTo PROC_END

                End If

            End With

            '   メッセージ無表示
            '/------------------------------------------------------------------------------
            '   仕入先別品単価情報取得
            '------------------------------------------------------------------------------
            If PI_SirTnkArg.SIRHIN_TANKA_KBN >= genmSirhinTankaKbn.SirHin Then
                ' The supplier row is shown only when SIRHIN_TANKA_KBN is at or above SirHin
                ' and a row exists. Only a non-zero price takes the cursor, and a read error
                ' returns -255 with its message.
                iRet = Read_M55_SIRSK_HIN_TNK(PI_SirTnkArg.SIRSK_CD, PI_HinCd, TnkInfo, RtnMsg)
                If iRet = 0 Then
                    With m_FK08Info
                        With .Rows(rowId_Sir.S_H_TNK)
                            ' The row appears and can be selected even for a registered 0.
                            .IsVisible = True
                            .TrkTnk.Kin = TnkInfo.TRK_TNK_NUKI
                            .TrkTnk.Kin = Com07_RoundDecimal(.TrkTnk.Kin, gKetaTANKA_SYOSU_DISP, PI_SirTnkArg.KNG_HSU_FL, False)
                            .TrkTnk.CanSelect = True
                        End With
                    End With

                    '   単価有の際、標準単価の代わりにカーソルを合わせる
                    With m_FK08Info
                        ' For example, a supplier price of 780 moves the cursor to index 3,
                        ' whatever row TKA_SYURUI chose.
                        If TnkInfo.TRK_TNK_NUKI <> 0 Then
                            .InitRowIdx = rowId_Sir.S_H_TNK
                            .InitColIdx = FK08ColIdx.TrkTnk
                        End If
                    End With

                ElseIf iRet = 15 Then

                Else
                    'エラーメッセージは表示しなくて問題なし
                    GoTo PROC_END

                End If
            End If


            '/------------------------------------------------------------------------------
            '/   初期化チェック
            '/------------------------------------------------------------------------------
            dlg = New FRM_FK08
            ' A dialog that is already Abort after construction is not shown, and RtnCd stays
            ' -255.
            If dlg.DialogResult = System.Windows.Forms.DialogResult.Abort Then
                GoTo PROC_END
            End If

            '/------------------------------------------------------------------------------
            '/   ダイアログ表示
            '/------------------------------------------------------------------------------

            dlg.ShowDialog(PI_OwnerForm)
            ' Disposed before IsSelected is read. m_FK08Info is module state and keeps the
            ' selection after the form is gone.
            dlg.Dispose()
            dlg = Nothing

            '
            '/------------------------------------------------------------------------------
            '/   単価取得
            '/------------------------------------------------------------------------------
            If m_FK08Info.IsSelected = True Then
                'ダイアログ上で有効な値が選択された
                RtnCd = 0
                ' SelectedTnk is returned unchanged, with no rounding or rate.
                PO_SirTnk = m_FK08Info.SelectedTnk
            Else
                'ダイアログ上で有効な値が選択されずダイアログが閉じられた
                RtnCd = 100
            End If

            '処理成功
            GoTo PROC_END

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            RtnMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            If Not dlg Is Nothing Then
                Try
                    dlg.Dispose()
                    dlg = Nothing
                Catch ex As Exception
                End Try
            End If
            'メッセージ有のときにメッセージ出力
            If RtnMsg <> "" Then
                MessageBox.Show(RtnMsg, C_MODULE_NAME, _
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Try
PROC_END:
        ShowSirTnkBox = RtnCd

    End Function

#End Region
    ''' <summary>
    ''' 得意先別品単価マスタ読込
    ''' </summary>
    ''' <param name="PI_TokskCd">[IN]得意先CD</param>
    ''' <param name="PI_HinCd">[IN]品CD</param>
    ''' <param name="PO_Struct">[OUT]単価情報</param>
    ''' <param name="PO_ErrMsg">[OUT]エラー時エラーメッセージ</param>
    ''' <returns>
    ''' 0:正常終了
    ''' 15:データなし
    ''' 上記以外:システムエラー
    ''' </returns>
    ''' <remarks></remarks>
    Private Function Read_M54_TOKSK_HIN_TNK(ByVal PI_TokskCd As String, _
                                        ByVal PI_HinCd As String, _
                                        ByRef PO_Struct As typMstTnk, _
                                        ByRef PO_ErrMsg As String _
                                        ) As Integer
        Dim strSQL As String
        ' Typed as Com01Err so the result can be compared with Com01Err.Inv.
        Dim iRet As Com01Def.Com01Err
        ' Declared before the Try so Finally can dispose it on every exit.
        Dim recValues As DataSet = Nothing

        ' This stays the result after the system-error GoTo and after an exception, because
        ' nothing else assigns the function name before those exits.
        Read_M54_TOKSK_HIN_TNK = -255

        Try

            ' PO_ErrMsg is bound ByRef to the caller's RtnMsg, so a successful or not-found
            ' read also clears any earlier text. The caller's Finally block shows only what
            ' the last read left here.
            PO_ErrMsg = ""
            ' Cleared before the query so that a 15 or an error never hands back prices from
            ' an earlier read. Callers reuse one TnkInfo variable across the site, customer
            ' and supplier reads.
            PO_Struct.Initialize()
            strSQL = ""
            strSQL = strSQL & "SELECT "
            strSQL = strSQL & " THT.URI_TNK_NUKI, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_RENT, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_HI, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_TUKI, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_KIHON, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_HOSYO "
            ' "FROM" has no trailing space, and the next fragment starts with one. Every fragment
            ' relies on such leading or trailing spaces to keep the SQL words apart.
            strSQL = strSQL & "FROM"
            strSQL = strSQL & " M54_TOKSK_HIN_TNK AS THT "
            strSQL = strSQL & "WHERE "
            ' Single quotes in the codes are doubled, so a code containing one stays inside
            ' the string literal.
            strSQL = strSQL & " THT.TOKSK_CD = '" & Replace(PI_TokskCd, "'", "''") & "' AND "
            strSQL = strSQL & " THT.HIN_CD = '" & Replace(PI_HinCd, "'", "''") & "' AND "
            ' gstrKaiCd limits the row to the current company.
            strSQL = strSQL & " THT.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' "

            recValues = New DataSet
            ' Fills recValues with the result. A non-zero return is either Com01Err.Inv or a
            ' failure.
            iRet = gcnnMain.ExecuteAdapter(strSQL, recValues, "")
            If iRet <> 0 Then
                'データ読込抽出対象無
                If iRet = Com01Def.Com01Err.Inv Then
                    ' Com01Err.Inv is mapped to 15. Every caller in this module takes 15 as
                    ' "no registered price" and moves on to the next source without any
                    ' message.
                    Return 15
                    '処理なし
                Else
                    'システムエラー
                    PO_ErrMsg = "得意先別商品単価マスタの読み込みに失敗しました。"
                    ' Finally still disposes the DataSet before control reaches PROC_END, and the
                    ' return stays -255 from the top.
                    GoTo PROC_END
                End If
            End If

            ' Only the first row is read. A DBNull in any of these six columns cannot be
            ' converted to Decimal, so it lands in the Catch and the function returns -255
            ' with the exception text in PO_ErrMsg.
            With recValues.Tables(0).Rows(0)
                PO_Struct.TRK_TNK_NUKI = .Item("URI_TNK_NUKI")
                PO_Struct.TRK_TNK_NUKI_RENT = .Item("URI_TNK_NUKI_RENT")
                PO_Struct.TRK_TNK_NUKI_HI = .Item("URI_TNK_NUKI_HI")
                PO_Struct.TRK_TNK_NUKI_TUKI = .Item("URI_TNK_NUKI_TUKI")
                PO_Struct.TRK_TNK_NUKI_KIHON = .Item("URI_TNK_NUKI_KIHON")
                PO_Struct.TRK_TNK_NUKI_HOSYO = .Item("URI_TNK_NUKI_HOSYO")
            End With


            ' Returning inside the Try still runs Finally, which disposes the DataSet.
            Return 0

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            Try
                If Not recValues Is Nothing Then
                    ' Errors from Dispose are swallowed so they cannot replace the return value.
                    recValues.Dispose()
                    recValues = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try

' Reached after a system error or an exception, and the function then returns -255.
PROC_END:


    End Function

    ''' <summary>
    ''' 現場別品単価マスタ読込
    ''' </summary>
    ''' <param name="PI_TokskCd">[IN]得意先CD</param>
    ''' <param name="PI_GenbaCd">[IN]現場CD</param>
    ''' <param name="PI_HinCd">[IN]品CD</param>
    ''' <param name="PO_Struct">[OUT]単価情報</param>
    ''' <param name="PO_ErrMsg">[OUT]エラー時エラーメッセージ</param>
    ''' <returns>
    ''' 0:正常終了
    ''' 15:データなし
    ''' 上記以外:システムエラー
    ''' </returns>
    ''' <remarks></remarks>
    Private Function Read_M65_GENBA_HIN_TNK(ByVal PI_TokskCd As String, _
                                        ByVal PI_GenbaCd As String, _
                                        ByVal PI_HinCd As String, _
                                        ByRef PO_Struct As typMstTnk, _
                                        ByRef PO_ErrMsg As String _
                                        ) As Integer
        Dim strSQL As String
        Dim iRet As Com01Def.Com01Err
        Dim recValues As DataSet = Nothing

        ' -255 remains the result for the system-error GoTo and for an exception.
        Read_M65_GENBA_HIN_TNK = -255

        Try

            ' Clearing here also clears the caller's RtnMsg, because the caller passes it ByRef.
            PO_ErrMsg = ""
            ' Cleared before the query, so a 15 or a failure returns all six prices at 0.
            PO_Struct.Initialize()
            strSQL = ""
            strSQL = strSQL & "SELECT "
            strSQL = strSQL & " THT.URI_TNK_NUKI, "
            '//20240907 追加<S>
            strSQL = strSQL & " THT.URI_TNK_NUKI_RENT, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_HI, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_TUKI, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_KIHON, "
            strSQL = strSQL & " THT.URI_TNK_NUKI_HOSYO "
            '//20240907 追加<E>
            strSQL = strSQL & "FROM"
            strSQL = strSQL & " M65_GENBA_HIN_TNK AS THT "
            strSQL = strSQL & "WHERE "
            ' Keyed by customer, site, item and company. All four must match for the site
            ' price to be used.
            strSQL = strSQL & " THT.TOKSK_CD = '" & Replace(PI_TokskCd, "'", "''") & "' AND "
            ' The site code is part of the key, so a row registered for another customer with the
            ' same site code is not matched.
            strSQL = strSQL & " THT.GENBA_CD = '" & Replace(PI_GenbaCd, "'", "''") & "' AND "
            strSQL = strSQL & " THT.HIN_CD = '" & Replace(PI_HinCd, "'", "''") & "' AND "
            strSQL = strSQL & " THT.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' "

            recValues = New DataSet
            iRet = gcnnMain.ExecuteAdapter(strSQL, recValues, "")
            If iRet <> 0 Then
                'データ読込抽出対象無
                If iRet = Com01Def.Com01Err.Inv Then
                    ' No row for this exact customer, site and item. Callers then go on to the
                    ' customer table or leave the site row hidden.
                    Return 15
                    '処理なし
                Else
                    'システムエラー
                    PO_ErrMsg = "現場別商品単価マスタの読み込みに失敗しました。"
                    ' Finally disposes the DataSet, and the function then returns -255 with this
                    ' text in PO_ErrMsg.
                    GoTo PROC_END
                End If
            End If
            '//20240907 変更<S>　項目追加
            With recValues.Tables(0).Rows(0)
                ' The same six columns as the M54 read, so the site table fills every typMstTnk
                ' field.
                PO_Struct.TRK_TNK_NUKI = .Item("URI_TNK_NUKI")
                PO_Struct.TRK_TNK_NUKI_RENT = .Item("URI_TNK_NUKI_RENT")
                PO_Struct.TRK_TNK_NUKI_HI = .Item("URI_TNK_NUKI_HI")
                PO_Struct.TRK_TNK_NUKI_TUKI = .Item("URI_TNK_NUKI_TUKI")
                PO_Struct.TRK_TNK_NUKI_KIHON = .Item("URI_TNK_NUKI_KIHON")
                PO_Struct.TRK_TNK_NUKI_HOSYO = .Item("URI_TNK_NUKI_HOSYO")
            End With
            '//20240907 変更<E>　項目追加

            Return 0

        Catch ex As Exception
            ' The exception text goes to PO_ErrMsg, which the caller shows, and the return stays
            ' -255.
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            Try
                If Not recValues Is Nothing Then
                    recValues.Dispose()
                    recValues = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try

PROC_END:


    End Function


    ''' <summary>
    ''' 仕入先別品単価マスタ読込
    ''' </summary>
    ''' <param name="PI_SirskCd">[IN]仕入先CD</param>
    ''' <param name="PI_HinCd">[IN]品CD</param>
    ''' <param name="PO_Struct">[OUT]単価情報</param>
    ''' <param name="PO_ErrMsg">[OUT]エラー時エラーメッセージ</param>
    ''' <returns>
    ''' 0:正常終了
    ''' 15:データなし
    ''' 上記以外:システムエラー
    ''' </returns>
    ''' <remarks></remarks>
    Private Function Read_M55_SIRSK_HIN_TNK(ByVal PI_SirskCd As String, _
                                        ByVal PI_HinCd As String, _
                                        ByRef PO_Struct As typMstTnk, _
                                        ByRef PO_ErrMsg As String _
                                        ) As Integer
        Dim strSQL As String
        Dim iRet As Com01Def.Com01Err
        Dim recValues As DataSet = Nothing

        ' -255 remains the result for the system-error GoTo and for an exception.
        Read_M55_SIRSK_HIN_TNK = -255

        Try

            ' Clears the caller's RtnMsg as well, because it is bound ByRef.
            PO_ErrMsg = ""
            PO_Struct.Initialize()
            strSQL = ""
            strSQL = strSQL & "SELECT "
            ' Only the supplier price column is selected.
            strSQL = strSQL & " SHT.SIR_TNK_NUKI "
            strSQL = strSQL & "FROM"
            strSQL = strSQL & " M55_SIRSK_HIN_TNK AS SHT "
            strSQL = strSQL & "WHERE "
            ' Keyed by supplier, item and company.
            strSQL = strSQL & " SHT.SIRSK_CD = '" & Replace(PI_SirskCd, "'", "''") & "' AND "
            strSQL = strSQL & " SHT.HIN_CD = '" & Replace(PI_HinCd, "'", "''") & "' AND "
            strSQL = strSQL & " SHT.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' "
            recValues = New DataSet
            iRet = gcnnMain.ExecuteAdapter(strSQL, recValues, "")
            If iRet <> 0 Then
                'データ読込抽出対象無
                If iRet = Com01Def.Com01Err.Inv Then
                    ' No supplier price for this item. GetSirTnk then falls back to the master
                    ' price, and ShowSirTnkBox keeps the supplier row hidden.
                    Return 15
                    '処理なし
                Else
                    'システムエラー
                    PO_ErrMsg = "仕入先別商品単価マスタの読み込みに失敗しました。"
                    GoTo PROC_END
                End If
            End If

            ' Only TRK_TNK_NUKI is filled from the supplier table. The other typMstTnk fields
            ' stay at 0 from Initialize. A DBNull here ends in the Catch with -255.
            PO_Struct.TRK_TNK_NUKI = recValues.Tables(0).Rows(0).Item("SIR_TNK_NUKI")

            ' Returning inside the Try still runs Finally, which disposes the DataSet.
            Return 0

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            Try
                If Not recValues Is Nothing Then
                    recValues.Dispose()
                    recValues = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try

PROC_END:


    End Function

    ''' <summary>
    ''' 処理概要　 : 品CDを受け取って単価テーブルにある単価を求める。
    ''' </summary>
    ''' <param name="PI_HinCd">[In]検索対象の品CD</param>
    ''' <param name="PI_TaxProcFl">[In]消費税端数処理フラグ</param>
    ''' <param name="PI_GenkaKjnYmd">[In]原価基準日</param>
    ''' <param name="PO_LastSirTnk"></param>
    ''' <param name="PO_ErrMsg"></param>
    ''' <returns>
    ''' 0  : 処理終了
    ''' 15 : ヒットするデータがない場合
    ''' 上記以外 : エラー
    ''' </returns>
    ''' <remarks></remarks>
    Public Function FK08_GetLastSirTnk(ByVal PI_HinCd As String, _
                                ByVal PI_TaxProcFl As genmTaxProcFl, _
                                ByVal PI_GenkaKjnYmd As String, _
                                ByRef PO_LastSirTnk As Decimal, _
                                ByRef PO_ErrMsg As String) As Integer

        ' Returns the price of the newest matching purchase line for the item. It falls back
        ' to the item's standard purchase price when there is no such line or its price is 0.
        ' Returns 0 on success and -255 on a read error or exception.
        Dim recValues As DataSet = Nothing
        ' Receives ExecuteAdapter's result, which is compared with Com01Err.Inv below.
        Dim procFl As Integer

        ' Left at -255 for a system error or an exception.
        FK08_GetLastSirTnk = -255

        Try

            ' Declared Decimal, so the DataRow values are converted to Decimal when assigned.
            Dim LastTnk As Decimal

            ' Cleared first, so a missing item or an error leaves 0.
            PO_LastSirTnk = 0
            PO_ErrMsg = ""

            '最終仕入単価を取得するSQL。
            '0円の場合は仕入品マスタから単価を取り直す
            Dim cmdSQL As New System.Text.StringBuilder
            '----------------------------------------------------------------------
            cmdSQL.Length = 0
            cmdSQL.AppendLine("SELECT ")
            ' Selected alongside the prices. Only TANKA_ZEIOFF and HSIR_TNK_NUKI are read below.
            cmdSQL.AppendLine("M52.HIN_CD, ")
            ' ISNULL turns "no purchase line" into 0, which the code below treats the same as
            ' a zero price.
            cmdSQL.AppendLine("ISNULL(LST_T.TANKA_ZEIOFF,0) AS TANKA_ZEIOFF , ")
            ' Standard purchase price from the item master, used when the newest purchase line is
            ' missing or priced at 0.
            cmdSQL.AppendLine("M52.HSIR_TNK_NUKI ")



            '品マスタに仕入の単価を取る
            cmdSQL.AppendLine("FROM M52_HIN AS M52 ")

            '**仕入データより単価を取る（一番上の単価）
            cmdSQL.AppendLine("LEFT JOIN ")
            ' The derived table LST_T holds at most one row, the newest qualifying purchase line
            ' for this item.
            cmdSQL.AppendLine("( ")
            ' TOP 1 with the ORDER BY below picks a single line: the latest DEN_YMD, with
            ' DATA_NO, LINE_NO and MEI_SEQ breaking ties from highest down.
            cmdSQL.AppendLine("SELECT TOP 1 ")
            ' The derived table emits the requested company and item as constants, so it can
            ' be joined back to the M52 row on them.
            cmdSQL.AppendLine(" '" & Replace(gstrKaiCd, "'", "''") & "' AS KAISYA_CD, ")
            ' The item code is trimmed here and in both WHERE clauses, so a padded item code still
            ' matches.
            cmdSQL.AppendLine(" '" & Replace(Trim(PI_HinCd), "'", "''") & "' AS HIN_CD, ")

            ' Only the newest line counts. When its price is 0, the fallback is the standard
            ' price, not an older non-zero line.
            cmdSQL.AppendLine(" SB.TANKA_ZEIOFF ")
            cmdSQL.AppendLine("FROM ")
            ' Purchase headers are joined to their lines on company and data number.
            cmdSQL.AppendLine(" D31_SIR_HD AS SH ")
            cmdSQL.AppendLine(" INNER JOIN D32_SIR_BD AS SB ON ")
            cmdSQL.AppendLine("  (SH.KAISYA_CD = SB.KAISYA_CD AND ")
            cmdSQL.AppendLine("   SH.DATA_NO = SB.DATA_NO) ")
            ' Joined to the slip category so its TANKA_UPD_FL can be tested below.
            cmdSQL.AppendLine(" INNER JOIN C06_DENKU AS DN ON ")
            cmdSQL.AppendLine("  (SB.KAISYA_CD = DN.KAISYA_CD AND ")
            cmdSQL.AppendLine("   SB.DENKU_CD = DN.DENKU_CD) ")
            ' LEFT JOIN, so lines whose HIN_SYU_CD has no M62 row still qualify through the IS
            ' NULL test.
            cmdSQL.AppendLine(" LEFT JOIN M62_HIN_SYU AS HS ON ")
            cmdSQL.AppendLine("  (SB.KAISYA_CD = HS.KAISYA_CD AND ")
            cmdSQL.AppendLine("   SB.HIN_SYU_CD = HS.HIN_SYU_CD) ")
            ' Lines whose supplier is missing from M42, or whose DENKU_CD is missing from C06,
            ' are dropped by these inner joins.
            cmdSQL.AppendLine(" INNER JOIN M42_SIRSK AS SR ON ")
            cmdSQL.AppendLine("  (SH.KAISYA_CD = SR.KAISYA_CD AND ")
            cmdSQL.AppendLine("   SH.SIRSK_CD = SR.SIRSK_CD) ")
            cmdSQL.AppendLine("WHERE ")
            ' Limits the lines to the requested item.
            cmdSQL.AppendLine(" SB.HIN_CD = '" & Replace(Trim(PI_HinCd), "'", "''") & "' AND ")
            '品種分類が0または未設定の仕入データのみ単価を取る
            cmdSQL.AppendLine(" ((HS.HIN_SYU_BNR IS NULL) OR (HS.HIN_SYU_BNR = " & 0 & ")) AND ")
            '現行は単価更新フラグは"1(次伝票にも反映)"だったので 0は排他してみる。
            cmdSQL.AppendLine(" DN.TANKA_UPD_FL <> " & genmSIRDENKU_TANKA_UPD_FL.None & " AND ")
            ' A blank PI_GenkaKjnYmd removes the date limit, so the newest line overall is
            ' used. Otherwise only lines dated on or before the converted date count.
            If Trim(PI_GenkaKjnYmd) <> "" Then
                ' Com06_99toDD converts PI_GenkaKjnYmd into the form compared with DEN_YMD. The
                ' trailing AND is completed by the company condition, which is appended next on
                ' every path.
                cmdSQL.AppendLine(" SH.DEN_YMD <= '" & Replace(Com06_99toDD(PI_GenkaKjnYmd), "'", "''") & "' AND ")
            End If
            cmdSQL.AppendLine(" SH.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' ")

            cmdSQL.AppendLine("ORDER BY ")
            ' For example, two lines on the same DEN_YMD with DATA_NO 120 and 118 give the line
            ' from 120. Within one DATA_NO, the highest LINE_NO and then MEI_SEQ win.
            cmdSQL.AppendLine(" SH.DEN_YMD DESC, SH.DATA_NO DESC, SB.LINE_NO DESC, SB.MEI_SEQ DESC ")
            cmdSQL.AppendLine(") AS LST_T ON ")
            ' Joined back to M52 on the constant company and item columns emitted above.
            cmdSQL.AppendLine("LST_T.HIN_CD =M52.HIN_CD AND ")
            cmdSQL.AppendLine("LST_T.KAISYA_CD=M52.KAISYA_CD ")

            '検索品CD
            cmdSQL.AppendLine("WHERE ")
            ' The outer query returns at most the one M52 row for this item and company.
            cmdSQL.AppendLine("M52.HIN_CD = '" & Replace(Trim(PI_HinCd), "'", "''") & "' AND ")
            cmdSQL.AppendLine("M52.KAISYA_CD = '" & Replace(gstrKaiCd, "'", "''") & "' ")


            'SQL文実行
            recValues = New DataSet
            ' A non-zero result is either Com01Err.Inv, when the outer query finds no M52 row, or
            ' a failure.
            procFl = gcnnMain.ExecuteAdapter(cmdSQL.ToString(), recValues, "")
            If procFl <> 0 Then
                '読込対象なしの場合、
                If procFl = Com01Def.Com01Err.Inv Then
                    '処理なし
                    FK08_GetLastSirTnk = 0
                    ' A missing item returns 0 with PO_LastSirTnk 0 and no message.
                    GoTo PROC_END
                Else
                    'システムエラーの場合
                    PO_ErrMsg = "最終仕入単価の取得に失敗しました。" & vbCrLf _
                                 & "（仕入データ、伝区マスタ、仕入先マスタの読み込みエラー）"

                    ' Returns -255 with the message in PO_ErrMsg. Unlike the Get and Show
                    ' functions, this function shows nothing itself.
                    GoTo PROC_END
                End If
            End If

            '変数の参照渡し
            With recValues.Tables(0).Rows(0)
                'データがあれば、単価０円のごみデータが入ってないかチェック
                LastTnk = .Item("TANKA_ZEIOFF")
                ' A zero purchase price is replaced by HSIR_TNK_NUKI, so a line registered at
                ' 0 is never returned as the last price.
                If LastTnk = 0 Then '仕入データから単価が取れなかった場合
                    ' For example, a newest line of 0 with HSIR_TNK_NUKI 750 returns 750, while a
                    ' newest line of 720 returns 720 whatever HSIR_TNK_NUKI holds.
                    LastTnk = .Item("HSIR_TNK_NUKI")  '品マスタ上の標準仕入単価
                End If
            End With


            '端数処理を行う
            LastTnk = COM07_RoundDecimal(LastTnk, gKetaTANKA_SYOSU_CALC _
                                         , Com07.Com07_RoundKbn.UpDown, False)

            ' The price was rounded above with gKetaTANKA_SYOSU_CALC and the fixed
            ' Com07_RoundKbn.UpDown. The display digits and a caller's KNG_HSU_FL, used by the
            ' other lookups, do not apply here.
            PO_LastSirTnk = LastTnk

            FK08_GetLastSirTnk = 0
            GoTo PROC_END

        Catch ex As Exception
            Dim st As System.Diagnostics.StackFrame
            st = New System.Diagnostics.StackTrace().GetFrame(0)

            ' The exception text is returned to the caller in PO_ErrMsg rather than shown here.
            PO_ErrMsg = ex.Message & vbCrLf & vbCrLf _
                        & st.GetMethod().ReflectedType.ToString() + vbCrLf _
                        & st.GetMethod().Name
        Finally
            Try
                If Not recValues Is Nothing Then
                    recValues.Dispose()
                    recValues = Nothing
                End If
            Catch ex As Exception
            End Try
        End Try

' Reached on every exit. The return value was set before each GoTo, or stays -255 after an
' exception.
PROC_END:

    End Function

End Module
