' Defines a COM-creatable composer whose constructor sets its category to USSD and leaves all
' other behaviour to Composer.
Imports System.Runtime.InteropServices

Namespace Compose

    <ComVisible(True)> _
    <Guid("1E227499-A72F-49DC-ADAF-0424EEC063FE")> _
    <ProgId("Notify.USSDComposer")> _
    Public Class USSDComposer
        Inherits Composer
        Implements IUSSDComposer

        Public Sub New()
            _category = Fenvirel.Notify.Enums.MessageCategory.MC_USSD
        End Sub
    End Class
End Namespace
