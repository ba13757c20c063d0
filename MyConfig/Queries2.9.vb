Imports HelpersObnorelPublic
Imports HelpersAutoprov
Imports AutoprovConsts
Imports AutoprovDB = HelpersAutoprov.DB
Imports log = HelpersAutoprov.Log

Partial Public Class Queries2
    Partial Public Class Contacts

    End Class
End Class
