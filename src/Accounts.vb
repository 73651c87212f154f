''' <summary>
''' The carrier account of a plant, as Batch and BatchCancel read it from
''' XCARRIER_SUPPLIER_CARRIER. All fields start as empty strings.
''' </summary>
Public Class Accounts
    Public UPSAccount As String = ""
    Public UPSUserid As String = ""
    Public UPSPassword As String = ""
    Public UPSURL As String = ""
End Class

''' <summary>
''' Batch and BatchCancel create one, and no member of it is used.
''' </summary>
Public Class SHIPVIA
End Class
