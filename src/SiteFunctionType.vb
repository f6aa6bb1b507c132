''' <summary>
''' The site function ids that DataTypes.Settings.SiteFunctions.IsFunctionAllowed checks against
''' tbl_Company_Page_Settings.FunctionsAllowed. The ids the code also uses as numbers keep those;
''' the others have no number in the code and are numbered here.
''' </summary>
Public Enum SiteFunctionType
    Webshop = 1
    Page_NewsBlog = 2
    Url_Redirection_Service = 3
    Mobilweb = 4
    ImageViewer = 5
    Images_UseMobileVersion = 6
    Forum = 8
    GoogleAnalytics = 10
    GoogleSearch = 11
    Page_PageSearch = 15
    Activity = 34
End Enum
