Namespace DataTypes.SiteFunctions
    ''' <summary>
    ''' The webshop function ids that DataTypes.Webshop.Settings.IsFunctionAllowed checks against
    ''' tbl_Webshop_Settings.FunctionsAllowed. The ids the code also uses as numbers keep those; the
    ''' others have no number in the code and are numbered here (30 is taken by
    ''' ekonomi.controls.webshop.Settings.tFunctions.ConfirmationSupplier).
    ''' </summary>
    Public Enum tFunction
        MemberBonus = 1
        MemberReview = 2
        WebshopWishlist = 3
        MemberAutoStorage = 4
        WebshopCampaignCode = 5
        WebshopAskUs = 6
        WebshopWeRecommend = 7
        WebshopWeRecommendRandom = 8
        PricesStafflade = 9
        WebshopProductInterestNotification = 10
        InvoiceAddress = 11
        ProductSearch = 12
        MemberReseller = 13
        ProductTabs = 14
        SizeRetailPackage = 15
        GeneralShare = 16
        AlternativeProduct = 19
        OrderVatPerCountry = 26
    End Enum
End Namespace
