''' <summary>
''' Request states that NetBilling.CheckCurtailments tests and sets. Submitted is REQUEST_PENDING
''' (0) and Override is REQUEST_EXECUTED (1).
''' </summary>
Public Enum OverrideState
    ReqState_Submitted
    ReqState_Override
End Enum
