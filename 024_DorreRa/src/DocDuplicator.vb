' Exposes one read-write integer property, LastIndex, which starts at 1; the class declares no
' other members.
Option Strict On
Imports DevExpress.DataAccess
Imports EvlavelData
Imports EvlavelCOMObjects.Types
Imports EvlavelCOMObjects.Returns
Imports EvlavelCOMObjects.Inputs
Imports EvlavelCOMObjects.Settings
Imports Ionic.Zip
Imports EvlavelEnums
Imports EvlavelConstants

Public Class DocDuplicator




    Property LastIndex As Integer = 1




End Class
