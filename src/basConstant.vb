''' <summary>
''' Holds the string tags that label each kind of message in a game session, as public constants
''' that any code in the project can use without qualifying them by the module name. Every value is
''' distinct, and no tag is a prefix of another. Lengths run from three to nine characters, and most
''' tags start with MEG while a few start with MEF.
''' </summary>
Module basConstant
    ''' <summary>
    ''' This is the only tag without an MEG or MEF prefix, and at three characters it is the
    ''' shortest.
    ''' </summary>
    Public Const MESSAGE_END As String = "END"             '終了
    Public Const MESSAGE_VIEW As String = "MEGVIEW"         '観戦
    Public Const MESSAGE_INIT As String = "MEGINIT"         '初期化
    Public Const MESSAGE_DIFFERENCE As String = "MEGDIFF"   '差分
    Public Const MESSAGE_CHAT As String = "MEGCHAT"         'チャット
    Public Const MESSAGE_CHATBAN As String = "MEGCHBN"      'BAN
    ''' <summary>
    ''' The trailing hyphen is part of the value and makes the tag seven characters long, like most
    ''' others here.
    ''' </summary>
    Public Const MESSAGE_ERR As String = "MEGERR-"          'エラー
    Public Const MESSAGE_SITDOWN As String = "MEGSITD"      '入席
    ''' <summary>
    ''' This tag and the next two share the same Japanese label but have distinct values, so each
    ''' one marks a separate room-setting message.
    ''' </summary>
    Public Const MESSAGE_GAMESETTING As String = "MEGSTOR"   '部屋設定
    Public Const MESSAGE_SETSUPPLY As String = "MEGSTSP"     '部屋設定
    Public Const MESSAGE_SETPRESET As String = "MEGSTPS"     '部屋設定
    ''' <summary>
    ''' This is one of the few tags longer than seven characters, along with the reconnect,
    ''' reveal-setting and auto coin token tags.
    ''' </summary>
    Public Const MESSAGE_CONNECT_CONFIRMATION As String = "MEGSCOCO" '最終接続問い合わせ
    Public Const MESSAGE_RECONNECT As String = "MEGSRECO"    '再接続
    Public Const MESSAGE_RESEAT As String = "MEFRESE"        '着席選択
    Public Const MESSAGE_UPDATE As String = "MEGUPDT"        'バージョン
    Public Const MESSAGE_SOUND As String = "MEGSOUD"         '効果音
    Public Const MESSAGE_STARTOK As String = "MEGSTOK"       'ゲーム始める
    Public Const MESSAGE_CONNECTLIST As String = "MEGCOLS"   '接続リスト
    ''' <summary>
    ''' It shares its label with the initialization tag above but has its own value, so the two
    ''' cannot be swapped.
    ''' </summary>
    Public Const MESSAGE_RESET As String = "MEGTESE"         '初期化
    Public Const MESSAGE_INDEX As String = "MEGINDX"         'インデックス
    Public Const MESSAGE_AWAY As String = "MEGAWAY"          '離席
    Public Const MESSAGE_PLYLIST As String = "MEGPLYL"       'プレイヤーリスト
    Public Const MESSAGE_PLYINFO As String = "MEGINFO"       'プレイヤー情報
    Public Const MESSAGE_CHANGEPLAY As String = "MEGCNPL"    '行動プレイヤー
    Public Const MESSAGE_SUPPLYINFO As String = "MEGSPIN"    '山情報
    Public Const MESSAGE_SUPPLYCOUNT As String = "MEGSPCT"   '山枚数
    Public Const MESSAGE_SUPPLYPRIZE As String = "MEFSPPZ"   '山値段
    Public Const MESSAGE_SUPPLYBM As String = "MEFSPBM"      'BM
    ''' <summary>
    ''' At six characters this is the shortest MEF tag, and no other tag begins with it.
    ''' </summary>
    Public Const MESSAGE_TRASH As String = "MEFTRS"          '廃棄
    Public Const MESSAGE_HANDADD As String = "MEGHNAD"       '手札追加
    Public Const MESSAGE_HANDREMOVE As String = "MEGHNRM"    '手札削除
    Public Const MESSAGE_HANDSET As String = "MEGHNSE"       '手札設定
    Public Const MESSAGE_HANDENDSET As String = "MEGHESE"    '手札設定
    Public Const MESSAGE_PLAYADD As String = "MEGPLAD"       '場追加
    Public Const MESSAGE_PLAYREMOVE As String = "MEGPLRM"    '場削除
    Public Const MESSAGE_PLAYSET As String = "MEGPLSE"       '場設定
    Public Const MESSAGE_CARDGAIN As String = "MEGGAIN"      'カード獲得
    Public Const MESSAGE_CARDTRASH As String = "MEGTRAS"     'カード廃棄
    Public Const MESSAGE_CARDBACK As String = "MEGBACK"      'カード戻し
    Public Const MESSAGE_CARDDRAW As String = "MEGDRAW"      'カードドロー
    Public Const MESSAGE_CARDDISCARD As String = "MEGDISC"   'カード捨て
    Public Const MESSAGE_CARDREVEAL As String = "MEGREVE"    'カード公開
    Public Const MESSAGE_HANDREVEAL As String = "MEGHNRE"    'カード手札公開
    Public Const MESSAGE_GAMEINFO As String = "MEGGMIF"      'ゲーム情報
    Public Const MESSAGE_SELECT As String = "MEGSELE"        'カード選択
    Public Const MESSAGE_GAMEEND As String = "MEGGMED"       'ゲーム終了
    Public Const MESSAGE_DISCARDTOP As String = "MEGDSTP"    '捨てて山トップ
    Public Const MESSAGE_PREVGAIN As String = "MEGPRGA"      '前ターン見て
    Public Const MESSAGE_DURATION As String = "MEGDURA"      '永続系
    Public Const MESSAGE_ISLANDMAT As String = "MEGISLA"     '島
    Public Const MESSAGE_NATIVEVILLAGE As String = "MEGNAVI" '原住民の村
    Public Const MESSAGE_ASIDECARD As String = "MEGASID"     '脇に置いて
    Public Const MESSAGE_PERMANENT As String = "MEGPERM"     '永続昇格
    Public Const MESSAGE_SUBINFO As String = "MEGSBIF"       'サブ情報
    Public Const MESSAGE_REVEALSETTING As String = "MEGAREVA"       '公開設定
    ''' <summary>
    ''' At nine characters this is the longest tag in the set.
    ''' </summary>
    Public Const MESSAGE_AUTOCOINTOKEN As String = "MEGATCOTN"       'オートコイントークン
    ''' <summary>
    ''' Like the reseat, supply prize, supply BM and trash tags, this one uses the MEF prefix
    ''' instead of MEG.
    ''' </summary>
    Public Const MESSAGE_CHANGEGAME As String = "MEFCNGM"
    Public Const MESSAGE_GAMEBOARDPHASEALL As String = "MEGGMPA"
    Public Const MESSAGE_GAMEBOARDPHASE As String = "MEGGMPH"
    Public Const MESSAGE_GAMEBOARDDESCRIPTION As String = "MEGGMDE"
    Public Const MESSAGE_SHOWCLICKME As String = "MEGVICM"
End Module
