' Card types (Utils.GetCardNameByCardType) and pay methods (Functions.FormatCreditCardNumber).
' Cash, Invoice and Corporate are pay methods that are not cards, so no card number uses them.
Public Enum Enum_Payment_Type
    Credit_Card = 1
    Master_Card = 2
    Credit_Visa = 3
    Discover_Card = 6
End Enum

Public Enum Enum_Payment_Method
    AmEx = 1
    MasterCard = 2
    Visa = 3
    Cash = 4
    Invoice = 5
    Discover = 6
    Corporate = 7
End Enum
