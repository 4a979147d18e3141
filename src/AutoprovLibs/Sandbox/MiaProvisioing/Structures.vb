Namespace AutoprovLibs.Sandbox.MiaProvisioing

''' <summary>
''' Data of a provisioning request: one SIP account, the licence values and the licensing URLs.
''' Tools.BuildConfigurationXML and Cloud.Tools.BuildXML turn every property of c_SipAccount
''' (except UniqueIDOfAccount) and of c_License into a Name/Value Param.
''' </summary>
Public Class HandlerRequest
    ''' <summary>
    ''' SipAccount, License and Licensing start as Nothing, so a request built with New has none of
    ''' them until a caller sets them; only c_Licensing's two lists are created up front.
    ''' </summary>
    Public Property SipAccount As c_SipAccount
    Public Property License As c_License
    Public Property Licensing As c_Licensing

    Public Class c_SipAccount
        ''' <summary>
        ''' This is the account's only property and the one the builders skip, so c_SipAccount adds
        ''' no Param at all.
        ''' </summary>
        Public Property UniqueIDOfAccount As String
    End Class

    ''' <summary>
    ''' Every property is a String, so flags, counts and dates arrive here as text; this class
    ''' neither types nor checks them.
    ''' </summary>
    Public Class c_License
        Public Property SDKLicensedFunctionality As String
        Public Property CustomerNumber As String
        Public Property LicenseKey As String
        Public Property IsCurrentlyInTrialMode As String
        Public Property IsLicenseKeyActive As String
        Public Property CachedValueAvailableNumOfLicenses As String
        Public Property CachedValueTotalNumOfLicensesAllowed As String
        Public Property HasThisInstallationBeenActivated As String
        Public Property InvoiceNumber As String
        Public Property LicenseDate As String
        Public Property ValidUntil As String
        Public Property Registered As String
        Public Property NumberOfLicenses As String
        Public Property RegisteredPhones As String
        Public Property LocalIP As String
        Public Property ActionLicenseCheckSuccess As String
        Public Property ActionRegistrationSuccess As String
        Public Property ActionUnregistrationSuccess As String
        Public Property ShowLicensingWindow As String
        Public Property LicenseLevelOfProduct As String
    End Class

    Public Class c_Licensing
        ''' <summary>
        ''' Both lists are created with each c_Licensing, so an instance made with New has two empty
        ''' lists rather than Nothing and can take Add at once.
        ''' </summary>
        Public Property WebLicURLs As New List(Of c_URL)
        Public Property LicURLs As New List(Of c_URL)
    End Class

    Public Class c_URL
        ''' <summary>
        ''' This is an Integer, whereas ResponseXML.Param.SetValue is a String, so carrying a URL
        ''' into a Param needs a conversion.
        ''' </summary>
        Public Property SetValue As Integer
        Public Property URL As String
    End Class
End Class

End Namespace

Namespace AutoprovLibs.Sandbox.MiaProvisioing.Structures

''' <summary>
''' The provisioning answer, written by the helper library's GenericToXML (XmlSerializer) as
''' root/Provisioning/{Exceptions/c_Exception, SipSccounts/c_SipAccount, EncryptedProvisioningData}.
''' EncryptedProvisioningData carries the AES-encrypted XML of ResponseXML.EncryptedProvisioningData
''' (root/{License, Licensing, Autoconfig, Polling}, each with Params/Param). Properties left
''' Nothing are not written.
''' </summary>
Public Class ResponseXML

    Public Class Param
        Public Property Name As String
        Public Property SetValue As String
        Public Property Value As String
    End Class

    Public Class RootProvisioning
        Public Property Provisioning As c_Provisioning

        Public Class c_Provisioning
            Public Property Exceptions As List(Of c_Exception)
            ''' <summary>
            ''' XmlSerializer names the element after the property, so the spelling SipSccounts is
            ''' what readers of the answer see; renaming the property changes the written element.
            ''' </summary>
            Public Property SipSccounts As List(Of c_SipAccount)
            Public Property EncryptedProvisioningData As String

            Public Class c_SipAccount
                Public Property Table As String
                Public Property prefix As String
                Public Property UniqueIDOfAccount As String
                Public Property Params As List(Of Param)
            End Class

            Public Class c_Exception
                Public Property Code As Integer
                Public Property Message As String
                ''' <summary>
                ''' This nests one c_Exception inside another, and XmlSerializer follows the chain.
                ''' The chain must end in Nothing: an exception that refers back to itself cannot be
                ''' written.
                ''' </summary>
                Public Property InnerException As c_Exception
            End Class
        End Class
    End Class

    ''' <summary>
    ''' This is the class whose XML gets encrypted. It is distinct from the String property of the
    ''' same name in c_Provisioning, which carries the encrypted text.
    ''' </summary>
    Public Class EncryptedProvisioningData
        Public Property License As c_License
        Public Property Licensing As c_Licensing
        Public Property Autoconfig As c_Autoconfig
        Public Property Polling As c_Polling

        Public Class c_License
            Public Property Params As List(Of Param)
        End Class

        Public Class c_Licensing
            ''' <summary>
            ''' Here each URL list is a wrapper with Params, unlike HandlerRequest.c_Licensing,
            ''' which holds List(Of c_URL); each c_URL therefore has to become a Param.
            ''' </summary>
            Public Property WebLicURLs As shared_URLs
            Public Property LicURLs As shared_URLs
        End Class

        Public Class shared_URLs
            Public Property Params As List(Of Param)
        End Class

        Public Class c_Autoconfig
            Public Property Params As List(Of Param)
        End Class

        Public Class c_Polling
            Public Property Params As List(Of Param)
            ''' <summary>
            ''' Polling is the only section with both its own Params and a URL list.
            ''' </summary>
            Public Property PollURLs As shared_URLs
        End Class
    End Class

End Class

End Namespace
