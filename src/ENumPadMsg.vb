''' <summary>
''' Message codes numbered upward from MSG_NULL = 0 for button clicks, selection changes and
''' closing.
''' </summary>
Public Enum ENumPadMsg
    MSG_NULL = 0
    MSG_BTN1_CLK
    MSG_BTN2_CLK
    MSG_BTN3_CLK
    MSG_BTNSTART_CLK
    MSG_BTNRUN_CLK
    MSG_BTNPAUSE_CLK
    MSG_RBTN_CHG
    MSG_CBOX_CHG
    MSG_LBOX_CHG
    MSG_CLOSE
End Enum
