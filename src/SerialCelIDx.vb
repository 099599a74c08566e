''' <summary>
''' Column indexes of APCreditMemoForm's serial/batch grid gvSerial, in the order of its markup:
''' the check box, serial no., expiration date, remaining qty and the selected-qty text box.
''' </summary>
Public Enum SerialCelIDx
    chkRow = 0
    serialNo = 1
    expirationdate = 2
    remQty = 3
    selectedQty = 4
End Enum
