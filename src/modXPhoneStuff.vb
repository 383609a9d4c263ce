''' <summary>
''' Defines the integer codes 0 to 57 that identify each phone button, from keypad digits through
''' line, call-control, window, codec and other buttons, with START and END marking the range.
''' GetXPhoneLineButton turns a line number into the code of that line's button, so callers can
''' reach line buttons by number rather than by constant name.
''' </summary>
Module modXPhoneStuff

  ''' <summary>
  ''' START and END bound the button codes inclusively; END equals EXIT, the last code, so a code
  ''' above 57 must raise END too.
  ''' </summary>
  Public Const XPHONE_BUTTON_START = 0

  ''' <summary>
  ''' Digit buttons take their own digit as code, so digit 7 is code 7, and star and hash continue
  ''' at 10 and 11, keeping the whole keypad within 0 to 11.
  ''' </summary>
  Public Const XPHONE_BUTTON_0 = 0
  Public Const XPHONE_BUTTON_1 = 1: Public Const XPHONE_BUTTON_2 = 2: Public Const XPHONE_BUTTON_3 = 3
  Public Const XPHONE_BUTTON_4 = 4: Public Const XPHONE_BUTTON_5 = 5: Public Const XPHONE_BUTTON_6 = 6
  Public Const XPHONE_BUTTON_7 = 7: Public Const XPHONE_BUTTON_8 = 8: Public Const XPHONE_BUTTON_9 = 9
  Public Const XPHONE_BUTTON_STAR = 10: Public Const XPHONE_BUTTON_HASH = 11
  ''' <summary>
  ''' The six line buttons are consecutive, 12 to 17, so line N has code 11 + N.
  ''' </summary>
  Public Const XPHONE_BUTTON_LINE_1 = 12: Public Const XPHONE_BUTTON_LINE_2 = 13
  Public Const XPHONE_BUTTON_LINE_3 = 14: Public Const XPHONE_BUTTON_LINE_4 = 15
  Public Const XPHONE_BUTTON_LINE_5 = 16: Public Const XPHONE_BUTTON_LINE_6 = 17
  ''' <summary>
  ''' From mute onward the codes run on without gaps up to exit at 57, so every value in the range
  ''' belongs to a button.
  ''' </summary>
  Public Const XPHONE_BUTTON_MUTE = 18: Public Const XPHONE_BUTTON_TRANSFER = 19: Public Const XPHONE_BUTTON_CONFERENCE = 20
  Public Const XPHONE_BUTTON_ADDRESS = 21: Public Const XPHONE_BUTTON_MENU = 22
  Public Const XPHONE_BUTTON_DIAL = 23: Public Const XPHONE_BUTTON_HANGUP = 24: Public Const XPHONE_BUTTON_CALL = 25
  Public Const XPHONE_BUTTON_QUESTION = 26
  Public Const XPHONE_BUTTON_MINIMIZE = 27: Public Const XPHONE_BUTTON_RESTORE = 28: Public Const XPHONE_BUTTON_CLOSE = 29
  Public Const XPHONE_BUTTON_BACKSPACE = 30: Public Const XPHONE_BUTTON_TAB = 31: Public Const XPHONE_BUTTON_SETTINGS = 32
  Public Const XPHONE_BUTTON_DIAGNOSTICS = 33: Public Const XPHONE_BUTTON_AUDIO_DEVICE = 34
  Public Const XPHONE_BUTTON_HYPERLINK = 35: Public Const XPHONE_BUTTON_LOGO = 36
  Public Const XPHONE_BUTTON_PUSH_TO_TALK = 37: Public Const XPHONE_BUTTON_MICROPHONE = 38: Public Const XPHONE_BUTTON_DND = 39
  Public Const XPHONE_BUTTON_SECURE = 40: Public Const XPHONE_BUTTON_AA = 41: Public Const XPHONE_BUTTON_AC = 42
  Public Const XPHONE_BUTTON_IGNORE = 43: Public Const XPHONE_BUTTON_SEND_TO_VOICE_MAIL = 44
  Public Const XPHONE_BUTTON_G711U = 45: Public Const XPHONE_BUTTON_G711A = 46: Public Const XPHONE_BUTTON_G723 = 47
  Public Const XPHONE_BUTTON_G729 = 48: Public Const XPHONE_BUTTON_SPEEX = 49: Public Const XPHONE_BUTTON_ILBC = 50
  Public Const XPHONE_BUTTON_GSM = 51: Public Const XPHONE_BUTTON_EVRC = 52
  Public Const XPHONE_BUTTON_KEYBOARD = 53
  Public Const XPHONE_BUTTON_REDIAL = 54: Public Const XPHONE_BUTTON_UPGRADE_CLIENT = 55
  Public Const XPHONE_BUTTON_HYPERLINK_2 = 56
  Public Const XPHONE_BUTTON_EXIT = 57

  ''' <summary>
  ''' Counting START through END inclusive gives 58 codes, 0 to 57.
  ''' </summary>
  Public Const XPHONE_BUTTON_END = 57

  Public Function GetXPhoneLineButton(ByVal LineID As Integer) As Integer

    Dim nButton As Integer
    ' Any other line, including 0 and negatives, returns -1, which lies outside START to END.
    nButton = -1
    Select Case LineID
      Case 1
        nButton = XPHONE_BUTTON_LINE_1
      Case 2
        nButton = XPHONE_BUTTON_LINE_2
      Case 3
        nButton = XPHONE_BUTTON_LINE_3
      Case 4
        nButton = XPHONE_BUTTON_LINE_4
      Case 5
        nButton = XPHONE_BUTTON_LINE_5
      Case 6
        nButton = XPHONE_BUTTON_LINE_6
    End Select

    ' Assigning to the function name sets the value returned when End Function is reached.
    GetXPhoneLineButton = nButton

  End Function
End Module
