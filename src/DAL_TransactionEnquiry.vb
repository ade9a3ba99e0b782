''' <summary>
''' Transaction enquiry of the stationery and supplier screens. They create it beside their DAL
''' and call none of its members yet.
''' </summary>
Public Class DAL_TransactionEnquiry
End Class
