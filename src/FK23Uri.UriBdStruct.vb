' Builds one sales-slip detail line for a rental item that is still out at the closing date,
' filling PO_UriBd from the shipment data and the slip header. The billing period runs from the
' start date (normal processing) or from the day after the previous close (continuation) up to the
' current close. Months, days and unit prices are then chosen per item class, and amount, cost and
' per-line tax are computed. Unless the item is lump-sum, a base-fee sub-line and a guarantee
' sub-line are also filled from the order's sub-line rows. The function returns 0 on success and
' -255 on any failure, with the message left in PO_ErrMsg.
Option Strict On
Option Explicit On

Imports MiteRio.LornefenDll
Imports MiteRio.FK01
Imports MiteRio.FK14
Imports MiteRio.Com06
Imports GrapeCity.Win.Editors

Partial Public Module FK23Uri

	'----------------------------------------------------------------------
	'　機能：受注データより、売上データを作成する（未締処理用）
	'　引数：(In)     PI_SyukkaData        出荷データ構造体
	'　　　：(In)     PI_UriHd             売上伝票ヘッダ構造体
	'　　　：(Out)    PO_UriBd             売上伝票明細構造体
	'　　　：(Out)    PO_ErrMsg            エラーメッセージ
	'　戻値：0        正常終了
	'　　　：0以外    エラー発生 -1 エラーはセットされたメッセージボックスで表示済み
	'　　　：　　　　　　　　    -2 エラーはPO_ErrMsgにセットして戻す　⇒呼び元でメッセージ表示必要
	'----------------------------------------------------------------------
	Private Function SetUriBdStruct_MiHen(ByRef PI_SyukkaData As gtypSyukkaData, ByRef PI_UriHd As CLS_D11_Uri.gtypUriHd, ByRef PO_UriBd As CLS_D11_Uri.gtypUriBd, ByRef PO_ErrMsg As String) As Integer
		Dim sngNissu As Decimal	 '保証料行の日数
		' Shared buffer for the base-fee and guarantee sub-line reads; it is re-initialised before
		' each read so the second read never sees the first one's values.
		Dim tNebiki As CLS_D11_Uri.gtypUriBd2
		Dim iRet As Integer
		' Reused: in the settlement check it holds the previous close date, and in the
		' continuation branches it holds the last day of the guarantee period.
		Dim c締日日付 As String
		Dim strKet_Md As String
		Dim strKet_Md2 As String
		Dim strSimeYmd As String
		' Becomes True only when the settlement lookup returns 0. It then forces zero prices on
		' the main line, the base-fee line and the guarantee line, and overrides the remark.
		Dim blnTokkKessanFl As Boolean       '前回決算行データ有無フラグ
		' Holds a day difference for continued day rentals, clamped at zero before use.
		Dim lMYear As Long

		' Default failure code: every Exit Try and any exception leave -255; only a full run
		' reaches the assignment of 0.
		SetUriBdStruct_MiHen = -255
		tNebiki = New CLS_D11_Uri.gtypUriBd2
		blnTokkKessanFl = False
		Try
			PO_ErrMsg = ""
			' Resets the output so that fields which no branch sets keep their initial values.
			PO_UriBd.Initialize()

			'受注期間開始日[CHAR型(YYYYMMDD)]
			PO_UriBd.JyuStartYmd = PI_SyukkaData.START_YMD
			'受注期間切替日数
			PO_UriBd.JyuKirikaeNissu = PI_SyukkaData.JyuBd.KIRIKAE_NISSU

			'伝票区分コード [Required]
			Select Case PI_UriHd.GENKAKE_FL
				' A cash header gets one slip-kind code, and every other GENKAKE_FL value gets the
				' other.
				Case FKDef.genmGenKakeFl.Cash
					PO_UriBd.DENKU_CD = "520"
				Case Else
					PO_UriBd.DENKU_CD = "510"
			End Select

			'受注データNo
			PO_UriBd.JDATA_NO = PI_SyukkaData.JDATA_NO
			'受注伝票番号
			PO_UriBd.JYU_NO = PI_SyukkaData.JYU_NO
			'拡張ナンバー 受注
			PO_UriBd.CNTER_Jyu = PI_SyukkaData.JyuHd.CNTER
			'受注明細SEQ
			PO_UriBd.JMEI_SEQ = PI_SyukkaData.JMEI_SEQ
			'受注行No
			PO_UriBd.JLINE_NO = PI_SyukkaData.JyuBd.LINE_NO
			'出荷データNo
			PO_UriBd.SYUKKA_DATA_NO = PI_SyukkaData.SYUKKA_DATA_NO
			'返品予定日
			PO_UriBd.HENK_YMD = ""
			'継続処理フラグ (0:通常処理  1:継続)
			PO_UriBd.KEIZOKU_FL = PI_UriHd.KEIZOKU_FL
			'レンタル行フラグ [Required]
			PO_UriBd.RENTAL_FL = compRentSyuFl.Rent
			'レンタル明細種類 [Required]
			PO_UriBd.RENT_MEIS_TYPE = FKDef.genmRentMeisType.Mihen
			'月単価固定フラグ
			PO_UriBd.TUKITANKA_KOTEI_FL = genmTukiTankaFl.NotKoteiTanka
			'倉庫コード [Optional]
			PO_UriBd.SOUKO_CD = ""
			'品名コード 出荷データ
			PO_UriBd.HIN_CD = PI_SyukkaData.HIN_CD
			'商品名１
			PO_UriBd.HIN_NM1 = PI_SyukkaData.HIN_NM1
			'規格
			If PI_SyukkaData.D09_KIKAKU_MAE <> "" Then
				' The D09 spec text wins whenever it is non-empty; otherwise the shipment's own
				' spec is used.
				PO_UriBd.KIKAKU = PI_SyukkaData.D09_KIKAKU_MAE
			Else
				PO_UriBd.KIKAKU = PI_SyukkaData.KIKAKU
			End If
			'品種コード
			PO_UriBd.HIN_SYU_CD = PI_SyukkaData.HIN_SYU_CD
			'品種分類
			PO_UriBd.HIN_SYU_BNR = PI_SyukkaData.HIN_SYU_BNR
			'課税区分 [Required]
			PO_UriBd.KAZEI_CD = PI_SyukkaData.JyuBd.KAZEI_CD
			'税率 [Required]
			PO_UriBd.ZEIRIT = FK14_GetZeirit(m_Kazei, PO_UriBd.KAZEI_CD, PI_UriHd.DEN_YMD)
			'数量（商品）：出荷データ
			PO_UriBd.SUR = PI_SyukkaData.HenkZanSur_On_KonSimeYmd
			'単位
			PO_UriBd.TANI_NM = PI_SyukkaData.JyuBd.TANI_NM

			'期間ＦＲＯＭ－ＴＯ
			If PO_UriBd.HIN_SYU_BNR = FKDef.genmHinSyuBnr.Rent_Ikkatu OrElse PO_UriBd.HIN_SYU_BNR = FKDef.genmHinSyuBnr.Rent_HigimeIkkatu Then
				'ＦＲＯＭ
				PO_UriBd.KIKAN_FROM = Com06_99toDD(PI_SyukkaData.Toksk.PreSimeYmd_with_ChuHonKet)
				' The close date is put into slash form before Com06_ToDate parses it, and then
				' one day is added. For example, a previous close of 2024/03/20 yields KIKAN_FROM
				' "20240321".
				PO_UriBd.KIKAN_FROM = ToYMDFormat(PO_UriBd.KIKAN_FROM, FORMAT_DATE_TYPE.SLASH_YMD)

				PO_UriBd.KIKAN_FROM = DateAdd(DateInterval.DayOfYear, 1, Com06_ToDate(PO_UriBd.KIKAN_FROM, DATESTR_TYPE.YMD)).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
				'ＴＯ
				PO_UriBd.KIKAN_TO = Com06_99toDD(PI_SyukkaData.Toksk.KonSimeYmd)
				'棚卸日
				PO_UriBd.OFF_YMD = ""
				' Lump-sum items carry no inventory dates, and every money field is zeroed, so no
				' amount is billed on this line.
				PO_UriBd.OFF_YMD_Lst.Clear()
				'月数
				PO_UriBd.TUKISU = 0
				'日数
				PO_UriBd.NISSU = 0
				'単価
				PO_UriBd.TANKA = 0
				'原単価
				PO_UriBd.GENTANKA = 0
				'(通常)金額
				PO_UriBd.KIN = 0
				'原価
				PO_UriBd.GENKA = 0
				'内税額
				PO_UriBd.ZEIOFF = 0
				'消費税額
				PO_UriBd.ZEI = 0
				'一括消費税額
				PO_UriBd.IKKATUZEI = 0
				'原内税額
				PO_UriBd.GEN_ZEIOFF = 0
				'原消費税額
				PO_UriBd.GEN_ZEI = 0
			Else
				' Normal processing bills from the shipment start date; continuation bills from
				' the day after the previous close, by the same conversion as the lump-sum branch.
				If PI_UriHd.KEIZOKU_FL = genmKeizokuFlag.Tujo Then	 '通常の場合
					PO_UriBd.KIKAN_FROM = PI_SyukkaData.START_YMD
				Else												 'エラー以外の場合(継続等)
					PO_UriBd.KIKAN_FROM = Com06_99toDD(PI_SyukkaData.Toksk.PreSimeYmd_with_ChuHonKet)

					PO_UriBd.KIKAN_FROM = ToYMDFormat(PO_UriBd.KIKAN_FROM, FORMAT_DATE_TYPE.SLASH_YMD)

					PO_UriBd.KIKAN_FROM = DateAdd(DateInterval.DayOfYear, 1, Com06_ToDate(PO_UriBd.KIKAN_FROM, DATESTR_TYPE.YMD)).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)
				End If
				' Both branches end the period at the current close, so KIKAN_FROM and KIKAN_TO
				' are yyyyMMdd strings that the later string comparisons rely on.
				PO_UriBd.KIKAN_TO = Com06_99toDD(PI_SyukkaData.Toksk.KonSimeYmd)
				'日貸・月極のレンタル品種分類(通常月極、月極きりかえ、月極ひわり)
				Select Case PO_UriBd.HIN_SYU_BNR
					' Only these three classes load inventory dates here; the monthly-only class
					' clears them further down.
					Case FKDef.genmHinSyuBnr.Rent_Higime,
						 FKDef.genmHinSyuBnr.Rent_TukigimeHiwariNew,
						 FKDef.genmHinSyuBnr.Rent_TukigimeKirikae
						'棚卸日(" "区切りで複数が一つのStringにセットされている)
						PO_UriBd.OFF_YMD = PI_SyukkaData.OFF_YMD
						' The dates arrive space-separated in one string. They are split and
						' sorted ascending before dates outside the period are dropped and the
						' list is joined back, so an empty list yields an empty OFF_YMD.
						PO_UriBd.OFF_YMD_Lst = Com06_StrToList(PO_UriBd.OFF_YMD, " ")
						PO_UriBd.OFF_YMD_Lst.Sort()
						'請求期間外の棚卸日を削除する
						Call Trim_OffYmdLst_OutRange(PO_UriBd.OFF_YMD_Lst, PO_UriBd.KIKAN_FROM, PO_UriBd.KIKAN_TO)
						'PO_UriBd.OFF_YMD_Lstの要素数が０なら棚卸日属性のStringは空文字にしてしまう
						PO_UriBd.OFF_YMD = Com06_ListToStr(PO_UriBd.OFF_YMD_Lst, " ")
				End Select
				'単価
				PO_UriBd.TANKA = PI_SyukkaData.JyuBd.TANKA
				'原単価
				PO_UriBd.GENTANKA = PI_SyukkaData.JyuBd.GENTANKA
				'月数、日数、金額、消費税額、原価、原消費税額の設定
				Select Case PO_UriBd.HIN_SYU_BNR
					' Monthly-only items bill a fixed monthly price, so inventory dates inside the
					' period play no part.
					Case FKDef.genmHinSyuBnr.Rent_TukigimeOnly
						'月単価固定フラグのセット
						PO_UriBd.TUKITANKA_KOTEI_FL = genmTukiTankaFl.KoteiTanka
						'月極のみの場合は、請求期間内の棚卸はなし
						PO_UriBd.OFF_YMD = ""
						PO_UriBd.OFF_YMD_Lst.Clear()
						'月数を求める
						PO_UriBd.TUKISU = CDec(CInt(DateDiff(DateInterval.Month, Com06_ToDate(PO_UriBd.KIKAN_FROM, DATESTR_TYPE.YMD), Com06_ToDate(PO_UriBd.KIKAN_TO, DATESTR_TYPE.YMD))) + 1)
						'月数は1月とする
						If CDec(PO_UriBd.TUKISU) > 0 Then
							' Any positive month count collapses to 1. For example, 20240321 to
							' 20240420 gives DateDiff 1 + 1 = 2, which becomes 1. A zero or
							' negative count is left unchanged.
							PO_UriBd.TUKISU = 1
						End If
						PO_UriBd.NISSU = 0
						'ADD START 2022/04/26
						'前回決算済特殊決算チェック
						'継続の場合、前回締日が決算の月日を含み、既に決算が計上されていたら
						'金額は0円、その旨を備考に記載する
						If PO_UriBd.KEIZOKU_FL <> 0 Then

							' The previous close is treated as an 8-character yyyyMMdd string:
							' characters 6-7 give the day and characters 4-7 give MMDD. For
							' example, "20240331" gives day "31" and MMDD "0331".
							c締日日付 = Com06_DDto99(PI_SyukkaData.Toksk.PreSimeYmd_with_ChuHonKet)

							'締日
							strSimeYmd = PI_SyukkaData.Toksk.SimeYmdChkArgs.SIME_YMD(1)
							'四半期の月日
							strKet_Md = PI_SyukkaData.Toksk.SimeYmdChkArgs.KET_MD(0)
							'第三決算の月日
							strKet_Md2 = PI_SyukkaData.Toksk.SimeYmdChkArgs.KET_MD(1)

							'日が締日と異なり、月日がKET_MD(0)、(1)のどちらかと一致する場合
							If c締日日付.Substring(6, 2) <> strSimeYmd Then
								' The lookup runs only when the previous close day differs from
								' the regular closing day and its MMDD equals one of the two
								' settlement month-days.
								If c締日日付.Substring(4, 4) = strKet_Md OrElse c締日日付.Substring(4, 4) = strKet_Md2 Then
									' A negative return aborts with -255 and the callee's message.
									iRet = Read_D11_URI_HD_TokskKessan(PI_SyukkaData.SYUKKA_DATA_NO, c締日日付, PO_ErrMsg)
									If iRet < 0 Then
										Exit Try
									End If

									'行データあった(1)か、なかった(0)か
									If iRet = 0 Then
										' A return of 0 sets the flag and zeroes both unit prices,
										' so the amount and cost computed later become zero; a
										' return of 1 leaves the prices as read.
										blnTokkKessanFl = True
										PO_UriBd.TANKA = 0
										PO_UriBd.GENTANKA = 0

									End If

								End If
							End If
						End If
						'ADD E N D 2022/04/26
					Case FKDef.genmHinSyuBnr.Rent_Higime
						'日数を求める(返品予定日も加味する)
						iRet = SetNissu_Higime(PO_UriBd.KIKAN_FROM, PO_UriBd.KIKAN_TO, PO_UriBd.OFF_YMD_Lst, PO_UriBd.TUKISU, PO_UriBd.NISSU, PO_ErrMsg)
						' The day-rental day count depends on the inventory dates in the period;
						' any failure aborts the whole line.
						If iRet < 0 Then
							Exit Try
						End If
						'保証解約のための月数と日数のセット
						'保証解約金額設定のときに使用する日数
						PO_UriBd.NISSU_HOSYO_NASI = PO_UriBd.NISSU
						'日貸の場合保証日数があり かつ 請求期間に保証日数が含まれる場合日数を保証日数にする
						If PI_SyukkaData.JyuBd.HOSYO_NISSU <> 0 AndAlso PI_SyukkaData.Toksk.HOSYO_SEIQ_FL = 0 Then
							' NISSU_HOSYO_NASI keeps the unadjusted day count for guarantee
							' cancellation. Guarantee days apply only when they are non-zero and
							' HOSYO_SEIQ_FL is 0.
							If PO_UriBd.KEIZOKU_FL = genmKeizokuFlag.Tujo Then					'通常修正分
								' The guarantee days act as a floor. For example, 5 used days
								' under a 7-day guarantee bill 7, and 9 used days bill 9.
								If PI_SyukkaData.JyuBd.HOSYO_NISSU >= PO_UriBd.NISSU Then
									PO_UriBd.NISSU = PI_SyukkaData.JyuBd.HOSYO_NISSU
								End If
							Else																'継続等修正分
								'保証期間の最終日を取得
								c締日日付 = Com06.Com06_ToDate(PI_SyukkaData.START_YMD, DATESTR_TYPE.YMD).AddDays(CDbl(PI_SyukkaData.JyuBd.HOSYO_NISSU - 1)).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo)

								' The yyyyMMdd strings compare correctly as text because both are
								' 8 digits. A period that starts after the guarantee's last day
								' keeps the computed count.
								If PO_UriBd.KIKAN_FROM <= c締日日付 Then
									'日数のセット
									lMYear = DateDiff(DateInterval.Day, Com06_ToDate(c締日日付, DATESTR_TYPE.YMD), Com06_ToDate(PO_UriBd.KIKAN_TO, DATESTR_TYPE.YMD))
									' Bills only the days after the guarantee's last day, clamped
									' at 0. For example, START 20240101 with 10 guarantee days
									' ends on 20240110, so a KIKAN_TO of 20240120 gives 10 days.
									PO_UriBd.NISSU = CDec(If(lMYear > 0, lMYear, 0))
									'差額が発生する場合、備考をセットする
									PO_UriBd.BIKOU = "前回請求済み差引"
								End If
							End If
						End If
						'日貸の処理終わり
					Case FKDef.genmHinSyuBnr.Rent_TukigimeHiwariNew
						'月単価固定フラグのセット
						PO_UriBd.TUKITANKA_KOTEI_FL = genmTukiTankaFl.KoteiTanka
						'月ひわりの月数と日数の設定
						iRet = SetNissu_Hiwari_Tuki(PO_UriBd.KIKAN_FROM, PO_UriBd.KIKAN_TO, PO_UriBd.OFF_YMD_Lst, PO_UriBd.TUKISU, PO_UriBd.NISSU, PO_ErrMsg)
						' The month and day split comes from the period and the sorted inventory
						' dates; a failure aborts the line.
						If iRet < 0 Then
							Exit Try
						End If
						'保証解約のための月数と日数のセット
						'保証解約金額設定のときに使用する日数
						PO_UriBd.NISSU_HOSYO_NASI = PO_UriBd.NISSU
						'月ひわり新規の場合保証日数があり かつ 請求期間に保証日数が含まれる場合日数を保証日数にする
						If PI_SyukkaData.JyuBd.HOSYO_NISSU <> 0 AndAlso PI_SyukkaData.Toksk.HOSYO_SEIQ_FL = 0 Then
							If PO_UriBd.KEIZOKU_FL = genmKeizokuFlag.Tujo Then					'通常修正分
								' A guarantee of exactly 30 days is billed as one whole month with
								' no days and no inventory dates.
								If PI_SyukkaData.JyuBd.HOSYO_NISSU = 30 Then
									PO_UriBd.TUKISU = 1
									PO_UriBd.NISSU = 0
									PO_UriBd.OFF_YMD = ""
									PO_UriBd.OFF_YMD_Lst.Clear()
								ElseIf PO_UriBd.TUKISU <= 0 AndAlso PI_SyukkaData.JyuBd.HOSYO_NISSU >= PO_UriBd.NISSU Then
									' The guarantee floor on days applies only when no whole month
									' was computed.
									PO_UriBd.NISSU = PI_SyukkaData.JyuBd.HOSYO_NISSU
								End If
							Else																'継続等修正分
								'保証期間の最終日を取得
								c締日日付 = Calc_HosyoMaxDate(PI_SyukkaData.START_YMD, PI_SyukkaData.JyuBd.HOSYO_NISSU)
								'請求期間開始が保証期間の最終日以前なら
								If PO_UriBd.KIKAN_FROM <= c締日日付 Then
									'c締日日付 の翌日から日数を求める
									Call CalcNobeNissu(DateAdd(DateInterval.Day, 1, Com06_ToDate(c締日日付, DATESTR_TYPE.YMD)).ToString("yyyyMMdd", System.Globalization.DateTimeFormatInfo.InvariantInfo), PO_UriBd.KIKAN_TO, PO_UriBd.NISSU, 0, 0)
									' Days are counted from the day after the guarantee's last day
									' to KIKAN_TO, and the month count is dropped, so only those
									' remaining days are billed.
									PO_UriBd.BIKOU = "前回請求済み差引"
									PO_UriBd.TUKISU = 0
								End If
							End If
						End If
					' Both callees fill the months, days and prices of PO_UriBd directly. The
					' continuation variant also receives KIKAN_FROM and the trimmed inventory
					' list.
					Case FKDef.genmHinSyuBnr.Rent_TukigimeKirikae
						'月きりかえの場合の金額
						If PO_UriBd.KEIZOKU_FL = genmKeizokuFlag.Tujo Then
							'通常修正分
							iRet = SetNissuTanka_Kirikae_Syukka(0, PI_SyukkaData.OFF_YMD, PI_SyukkaData.START_YMD, PO_UriBd.KIKAN_TO,
																PI_SyukkaData.Toksk.HOSYO_SEIQ_FL,
																PI_SyukkaData.JyuBd.KIRIKAE_NISSU, PI_SyukkaData.JyuBd.HOSYO_NISSU,
																PI_SyukkaData.JyuBd.TANKA, PI_SyukkaData.JyuBd.TANKA_HIWARI, PO_UriBd, PO_ErrMsg)
							'PI_SyukkaData.START_YMD	：出荷データの期間開始年月日
							'PI_SyukkaData.JyuBd.TANKA	：受注データの単価（日割単価でない)
							'PI_SyukkaData.JyuBd.TANKA_HIWARI：受注データの単価（日割単価)
							If iRet < 0 Then
								Exit Try
							End If
						Else
							'継続等修正分
							'月きりかえの場合の月数、日数、金額の設定
							iRet = SetNissuTanka_Kirikae_Keizoku(1, PI_SyukkaData.OFF_YMD,
																 PI_SyukkaData.START_YMD, PO_UriBd.KIKAN_FROM, PO_UriBd.KIKAN_TO, PO_UriBd.OFF_YMD_Lst,
								PI_SyukkaData.Toksk.HOSYO_SEIQ_FL,
								PI_SyukkaData.JyuBd.KIRIKAE_NISSU, PI_SyukkaData.JyuBd.HOSYO_NISSU,
								PI_SyukkaData.JyuBd.TANKA, PI_SyukkaData.JyuBd.TANKA_HIWARI, PO_UriBd, PO_ErrMsg)
							If iRet < 0 Then
								Exit Try
							End If
						End If
				End Select

				'前回決算関連関数内で再計算（しないと前年分の金額のまま）
				Call AutoCalc_Kin(PI_UriHd, PO_UriBd, "エラー表示する")

				' The amount and cost are recomputed after the class-specific months, days and
				' prices, so zeroed prices from the settlement check reach KIN and GENKA. The tax
				' step that follows is limited to this line, keeping the guarantee row out of it.
				Call AutoCalc_Genka(PI_UriHd, PO_UriBd, "エラー表示する")

				'通常の消費税計算ルーチンから呼んでしまうと
				'保証金行の行も計算されてしまう
				Call AutoCalc_LineZei(PO_UriBd.KIN,
									  PI_UriHd.TAX_PROC_FL,
									  PI_UriHd.M32_TAX_HSU_FL,
									  PO_UriBd.ZEIRIT,
									  PO_UriBd.ZEIOFF,
									  PO_UriBd.ZEI)

				' Only the GyoSoto tax mode copies the line tax into IKKATUZEI; every other mode
				' stores 0.
				If PI_UriHd.TAX_PROC_FL = FKDef.genmTaxProcFl.GyoSoto Then
					PO_UriBd.IKKATUZEI = PO_UriBd.ZEI
				Else
					PO_UriBd.IKKATUZEI = 0
				End If

				Call AutoCalc_LineZei(PO_UriBd.GENKA,
									  PI_UriHd.TAX_PROC_FL,
									  PI_UriHd.M32_TAX_HSU_FL,
									  PO_UriBd.ZEIRIT,
									  PO_UriBd.GEN_ZEIOFF,
									  PO_UriBd.GEN_ZEI)

			End If
			'回収区分
			PO_UriBd.HAIT_KBN = PI_SyukkaData.JyuBd.HAIT_KBN
			'備考
			If PO_UriBd.BIKOU = "" Then
				' The order-line remark is used only when no branch wrote its own remark.
				PO_UriBd.BIKOU = PI_SyukkaData.JyuBd.BIKOU                  'ADD 2022/04/26
			End If

			'備考    ADD START 2022/04/26
			'前回決算済の場合は強制設定
			If blnTokkKessanFl Then
				' The settled-remark constant overrides any remark set above.
				PO_UriBd.BIKOU = C_BIKOU_SUMI_TOKSK_KESSAN
			End If
			'備考    ADD   E N D 2022/04/26

			'仕入先コード
			PO_UriBd.SIRSK_CD = PI_SyukkaData.JyuBd.SIRSK_CD
			'仕入データNO
			PO_UriBd.SIR_DATA_NO = 0
			'担当者CD
			PO_UriBd.CHECK_MK = PI_SyukkaData.JyuBd.CHECK_MK
			'親子フラグ
			PO_UriBd.SET_OYAKO_FL = PI_SyukkaData.JyuBd.SET_OYAKO_FL
			'更新者名
			PO_UriBd.INPMAN = gstrInpMan
			'更新指示
			PO_UriBd.KousinSiji = CLS_D11_Uri.enmKouSiji.Add
			'ADD START 2022/04/25
			'一括品の場合にはキホン料行と保証料行は存在しない
			If PO_UriBd.HIN_SYU_BNR <> FKDef.genmHinSyuBnr.Rent_Ikkatu AndAlso PO_UriBd.HIN_SYU_BNR <> FKDef.genmHinSyuBnr.Rent_HigimeIkkatu Then
				'キホン料行と保証料行に売上明細構造体に移してセットする

				'以下キホン料行ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－

				tNebiki.Initialize()

				' The base-fee row is read only in normal processing; for continuation, KihonLine
				' keeps what Initialize set.
				If PO_UriBd.KEIZOKU_FL = genmKeizokuFlag.Tujo Then
					'継続の場合、キホン料データは読み込まない[Required]
					iRet = Read_D07_JYU_BD_SubLine(PO_UriBd.JDATA_NO, PO_UriBd.JMEI_SEQ, FKDef.genmGyoSyuFl.KihonLine, tNebiki, PO_ErrMsg)
					If iRet < 0 Then
						Exit Try
					End If

					'キホン料行の課税区分 [Required]
					PO_UriBd.KihonLine.KAZEI_CD = PO_UriBd.KAZEI_CD
					'キホン料行の税率 [Required]
					PO_UriBd.KihonLine.ZEIRIT = PO_UriBd.ZEIRIT

					'データがあった場合、単価、金額、原単価、原価を置き換える
					If tNebiki.ExistLine Then
						'単価					ｷﾎﾝ料行の単価
						PO_UriBd.KihonLine.TANKA = tNebiki.TANKA
						' The settlement flag zeroes the price before the amount is computed, so
						' KIN becomes zero as well.
						If blnTokkKessanFl Then PO_UriBd.KihonLine.TANKA = 0   'ADD 2022/04/25
						'ｷﾎﾝ料行の金額計算
						AutoCalc_KihonKin(PO_UriBd.DENKU_CD,                    ' [I/ ]伝票区分コード GEN-KAKE-FL
										  PO_UriBd.HIN_SYU_BNR,                 ' [I/ ]品種分類
										  PO_UriBd.SUR,                         ' [I/ ]数量（商品）
										  PO_UriBd.KihonLine.TANKA,             ' [I/ ]単価
										  PI_UriHd.M32_KNG_HSU_FL,              ' [I/ ]金額小数区分
										  PO_UriBd.KihonLine.KIN)               ' [ /O]金額

						'ｷﾎﾝ料行の原単価		’原単価に対しては売上単価端数区分は適用しない
						PO_UriBd.KihonLine.GENTANKA = tNebiki.GENTANKA
						If blnTokkKessanFl Then PO_UriBd.KihonLine.GENTANKA = 0   'ADD 2022/04/25
						'ｷﾎﾝ料行の原金額計算
						AutoCalc_KihonKin(PO_UriBd.DENKU_CD,                    ' [I/ ]伝票区分コード GEN-KAKE-FL
										  PO_UriBd.HIN_SYU_BNR,                 ' [I/ ]品種分類
										  PO_UriBd.SUR,                         ' [I/ ]数量（商品）
										  PO_UriBd.KihonLine.GENTANKA,          ' [I/ ]単価
										  FKDef.genmKngHsuFl.UpDown,            ' [I/ ]金額小数区分
										  PO_UriBd.KihonLine.GENKA)             ' [ /O]金額
					Else
						' With no sub-line row, the unit price comes from the shipment data, and
						' the cost side is fixed at zero.
						PO_UriBd.KihonLine.TANKA = PI_SyukkaData.M52_HURI_TNK_NUKI_KIHON        '受注データの行状態と出荷データが日貸しかの条件評価の変化に対応する修正 2014/07/01
						If blnTokkKessanFl Then PO_UriBd.KihonLine.TANKA = 0   'ADD 2022/04/25
						'ｷﾎﾝ料行の金額計算
						AutoCalc_KihonKin(PO_UriBd.DENKU_CD,                    ' [I/ ]伝票区分コード GEN-KAKE-FL
										  PO_UriBd.HIN_SYU_BNR,                 ' [I/ ]品種分類
										  PO_UriBd.SUR,                         ' [I/ ]数量（商品）
										  PO_UriBd.KihonLine.TANKA,             ' [I/ ]単価
										  PI_UriHd.M32_KNG_HSU_FL,              ' [I/ ]金額小数区分
										  PO_UriBd.KihonLine.KIN)               ' [ /O]金額
						PO_UriBd.KihonLine.GENTANKA = 0
						PO_UriBd.KihonLine.GENKA = 0
					End If

					'ｷﾎﾝ料行の消費税計算
					AutoCalc_LineZei(PO_UriBd.KihonLine.KIN,          ' [I/ ]金額
									 PI_UriHd.TAX_PROC_FL,            ' [I/ ]消費税請求処理区分
									 PI_UriHd.M32_TAX_HSU_FL,         ' [I/ ]消費税小数区分
									 PO_UriBd.KihonLine.ZEIRIT,       ' [I/ ]税率
									 PO_UriBd.KihonLine.ZEIOFF,       ' [ /O]消費税計算対象額
									 PO_UriBd.KihonLine.ZEI)          ' [ /O]消費税額
					' Same GyoSoto rule as the main line: only that mode copies ZEI into
					' IKKATUZEI.
					If PI_UriHd.TAX_PROC_FL = FKDef.genmTaxProcFl.GyoSoto Then
						PO_UriBd.KihonLine.IKKATUZEI = PO_UriBd.KihonLine.ZEI
					Else
						PO_UriBd.KihonLine.IKKATUZEI = 0
					End If
					'ｷﾎﾝ料行の原消費税計算
					AutoCalc_LineZei(PO_UriBd.KihonLine.GENKA,        ' [I/ ]原価
									 PI_UriHd.TAX_PROC_FL,            ' [I/ ]消費税請求処理区分
									 PI_UriHd.M32_TAX_HSU_FL,         ' [I/ ]消費税小数区分
									 PO_UriBd.KihonLine.ZEIRIT,       ' [I/ ]税率
									 PO_UriBd.KihonLine.GEN_ZEIOFF,   ' [ /O]消費税計算対象額
									 PO_UriBd.KihonLine.GEN_ZEI)      ' [ /O]消費税額

					'Byte型ｴﾘｱ等初期化
					PO_UriBd.KihonLine.CNTER = -1
					' Marks the base-fee line as a new record to be added, the same as the main
					' line.
					PO_UriBd.KihonLine.KousinSiji = CLS_D11_Uri.enmKouSiji.Add

				End If
				'以上キホン料行ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－

				'以下保証料行ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－ー－

				tNebiki.Initialize()
				'保証料行
				iRet = Read_D07_JYU_BD_SubLine(PO_UriBd.JDATA_NO, PO_UriBd.JMEI_SEQ, FKDef.genmGyoSyuFl.HosyoLine, tNebiki, PO_ErrMsg)
				' The guarantee row is read for both normal and continuation processing, unlike
				' the base-fee row.
				If iRet < 0 Then
					Exit Try
				End If

				'税率(保証料行)[Required]
				PO_UriBd.HosyoLine.KAZEI_CD = tNebiki.KAZEI_CD
				' The rate is looked up from the guarantee row's own tax code at the slip date, so
				' it can differ from the main line's rate.
				PO_UriBd.HosyoLine.ZEIRIT = FK14_GetZeirit(m_Kazei, PO_UriBd.HosyoLine.KAZEI_CD, PI_UriHd.DEN_YMD)

				'料率計算の場合金額、消費税額、原価、原消費税額の設定
				If PI_SyukkaData.M52_HOSYO_TYPE_FL = FKDef.genmHosyoTypeFl.TeiGaku Then '定額の場合
					'期間開始日
					If PI_UriHd.KEIZOKU_FL = genmKeizokuFlag.Tujo Then
						'通常の場合
						If PI_SyukkaData.JyuHd.HOSYO_FROM_FL = 0 Then
							' HOSYO_FROM_FL 0 starts the guarantee at HAIT_YMD; any other value
							' starts it at the billing period start.
							PO_UriBd.HosyoLine.KIKAN_FROM = PI_SyukkaData.HAIT_YMD
						Else
							PO_UriBd.HosyoLine.KIKAN_FROM = PO_UriBd.KIKAN_FROM
						End If
					Else
						'継続等の場合キホン料行と同じにする
						PO_UriBd.HosyoLine.KIKAN_FROM = PO_UriBd.KIKAN_FROM
						PO_UriBd.HosyoLine.KIKAN_FROM = PO_UriBd.KIKAN_FROM
					End If

					'期間終了日
					PO_UriBd.HosyoLine.KIKAN_TO = PO_UriBd.KIKAN_TO
					'日数
					'実際の期間で計算する
					Call CalcNobeNissu(PO_UriBd.HosyoLine.KIKAN_FROM, PO_UriBd.HosyoLine.KIKAN_TO, sngNissu, 0, 0)
					' The fixed-amount guarantee uses the actual span from its own start date, not
					' the main line's NISSU; the same day count feeds both the amount and the
					' cost.
					PO_UriBd.HosyoLine.NISSU = sngNissu
					'単価
					PO_UriBd.HosyoLine.TANKA = tNebiki.TANKA
					' A zero price under the settlement flag makes the guarantee amount zero.
					If blnTokkKessanFl Then PO_UriBd.HosyoLine.TANKA = 0   'ADD 2022/04/25
					'保証料行の金額計算
					Call AutoCalc_HosyoKin(PO_UriBd.DENKU_CD,                ' [I/ ]伝票区分コード GEN-KAKE-FL
										   PO_UriBd.HIN_SYU_BNR,            ' [I/ ]品種分類
										   PO_UriBd.SUR,                    ' [I/ ]数量（商品）
										   PO_UriBd.HosyoLine.TANKA,        ' [I/ ]単価
										   sngNissu,                        ' [I/ ]日数
										   PI_UriHd.M32_KNG_HSU_FL,         ' [I/ ]金額小数区分
										   PO_UriBd.HosyoLine.KIN)          ' [ /O]金額

					'保証料行の原単価		’原単価に対しては売上単価端数区分は適用しない
					PO_UriBd.HosyoLine.GENTANKA = tNebiki.GENTANKA
					If blnTokkKessanFl Then PO_UriBd.HosyoLine.GENTANKA = 0   'ADD 2022/04/25
					'保証料行の原金額計算
					Call AutoCalc_HosyoKin(PO_UriBd.DENKU_CD,                ' [I/ ]伝票区分コード GEN-KAKE-FL
										   PO_UriBd.HIN_SYU_BNR,            ' [I/ ]品種分類
										   PO_UriBd.SUR,                    ' [I/ ]数量（商品）
										   PO_UriBd.HosyoLine.GENTANKA,     ' [I/ ]単価
										   sngNissu,                        ' [I/ ]日数
										   FKDef.genmKngHsuFl.UpDown,       ' [I/ ]金額小数区分
										   PO_UriBd.HosyoLine.GENKA)        ' [ /O]金額

				Else
					'料率の場合
					'期間開始日
					PO_UriBd.HosyoLine.KIKAN_FROM = PO_UriBd.KIKAN_FROM
					'期間終了日
					PO_UriBd.HosyoLine.KIKAN_TO = PO_UriBd.KIKAN_TO
					'日数
					PO_UriBd.HosyoLine.NISSU = CDec(PO_UriBd.NISSU)
					'単価
					PO_UriBd.HosyoLine.TANKA = 0
					'保証料行の金額計算
					Call AutoCalc_HosyoKin(PO_UriBd.DENKU_CD,                ' [I/ ]伝票区分コード GEN-KAKE-FL
										   PO_UriBd.HIN_SYU_BNR,            ' [I/ ]品種分類
										   PO_UriBd.KIN,                    ' [I/ ]金額
										   PI_SyukkaData.M52_HOSYO_RITU,    ' [I/ ]料率
										   PI_UriHd.M32_KNG_HSU_FL,         ' [I/ ]金額小数区分
										   PO_UriBd.HosyoLine.KIN)          ' [ /O]金額

					'原単価
					PO_UriBd.HosyoLine.GENTANKA = 0
					'保証料行の原金額計算
					Call AutoCalc_HosyoKin(PO_UriBd.DENKU_CD,                                           ' [I/ ]伝票区分コード GEN-KAKE-FL
										   PO_UriBd.HIN_SYU_BNR,                                        ' [I/ ]品種分類
										   PO_UriBd.GENKA,                                              ' [I/ ]金額
										   PI_SyukkaData.M52_HOSYO_RITU,                                ' [I/ ]料率
										   FKDef.genmKngHsuFl.UpDown,                                   ' [I/ ]金額小数区分
										   PO_UriBd.HosyoLine.GENKA)                                    ' [ /O]金額

					' Rate-based amounts are derived from the main line's KIN and GENKA, which
					' must already be computed, so the settlement flag zeroes the results
					' directly.
					If blnTokkKessanFl Then         'ADD 2022/04/25
						PO_UriBd.HosyoLine.KIN = 0
						PO_UriBd.HosyoLine.GENKA = 0
					End If
				End If
				'保証料行の消費税計算
				AutoCalc_LineZei(PO_UriBd.HosyoLine.KIN,          ' [I/ ]金額
								 PI_UriHd.TAX_PROC_FL,            ' [I/ ]消費税請求処理区分
								 PI_UriHd.M32_TAX_HSU_FL,         ' [I/ ]消費税小数区分
								 PO_UriBd.HosyoLine.ZEIRIT,       ' [I/ ]税率
								 PO_UriBd.HosyoLine.ZEIOFF,       ' [ /O]消費税計算対象額
								 PO_UriBd.HosyoLine.ZEI)          ' [ /O]消費税額
				' Same GyoSoto rule for the guarantee line's IKKATUZEI.
				If PI_UriHd.TAX_PROC_FL = FKDef.genmTaxProcFl.GyoSoto Then
					PO_UriBd.HosyoLine.IKKATUZEI = PO_UriBd.HosyoLine.ZEI
				Else
					PO_UriBd.HosyoLine.IKKATUZEI = 0
				End If
				'保証料行の原消費税計算
				AutoCalc_LineZei(PO_UriBd.HosyoLine.GENKA,        ' [I/ ]原価
								 PI_UriHd.TAX_PROC_FL,            ' [I/ ]消費税請求処理区分
								 PI_UriHd.M32_TAX_HSU_FL,         ' [I/ ]消費税小数区分
								 PO_UriBd.HosyoLine.ZEIRIT,       ' [I/ ]税率
								 PO_UriBd.HosyoLine.GEN_ZEIOFF,   ' [ /O]消費税計算対象額
								 PO_UriBd.HosyoLine.GEN_ZEI)      ' [ /O]消費税額
				'Byte型ｴﾘｱ等初期化
				PO_UriBd.HosyoLine.CNTER = -1
				' Marks the guarantee line as a new record to be added, the same as the main line.
				PO_UriBd.HosyoLine.KousinSiji = CLS_D11_Uri.enmKouSiji.Add
			End If
			'ADD  E N D 2022/04/25

			SetUriBdStruct_MiHen = 0
			'UPD START 2022/04/25
		Catch ex As Exception
			' Frame 0 of a fresh stack trace is this function, so the message names the function's
			' own type and method.
			Dim stackFrame As System.Diagnostics.StackFrame = New System.Diagnostics.StackTrace().GetFrame(0)


			' The return value stays -255; the caller must show PO_ErrMsg itself.
			PO_ErrMsg = ex.Message & vbCrLf & vbCrLf & stackFrame.GetMethod().ReflectedType.ToString & vbCrLf & stackFrame.GetMethod().Name

		End Try
		'UPD E N D 2022/04/25

	End Function

End Module
