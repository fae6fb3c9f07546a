' Holds the fixed COM identifiers as string constants. Each exported class has a triple of class
' ID, interface ID and event ID, and each of the two interfaces has a single ID. CVTControlsLib
' passes its triple to the ComClass attribute, while IVTControls and IVTControlsClient take theirs
' through Guid attributes. The constants are Friend, so other code in the assembly can reach them,
' but COM only sees them through those attributes. Changing a value gives the type a new COM
' identity, and clients registered against the old one would no longer find it.
Option Strict Off
Option Explicit On

Module modGUIDs
' VTControls.dll
'
Friend Const CControlButtonClassID As String = "3F1B9BD4-4F58-4B78-BCDD-72AD2C4ABF4B"
''' <summary>
''' Constants are grouped per class in the order ComClass takes them: class ID, then interface ID,
''' then event ID. The three values in a group must differ from each other and from every other
''' group.
''' </summary>
Friend Const CControlButtonInterfaceID As String = "8F91B708-0D26-4933-8CA1-5A1225D9ED07"
Friend Const CControlButtonEventID As String = "CDB38CEB-4F5D-47CC-8C25-4F2EE387EFFD"
Friend Const CControlCheckboxClassID As String = "47FEEB9E-7C84-4502-8A0A-25CDED13DC2E"
Friend Const CControlCheckboxInterfaceID As String = "F7EDCEAB-472E-44C3-A054-66C7ACA14398"
Friend Const CControlCheckboxEventID As String = "C1406825-AC99-4BD0-951E-5284F554B257"
Friend Const CControlClockClassID As String = "B3785157-2A03-4780-A3F8-9411B3D94CE3"
Friend Const CControlClockInterfaceID As String = "9667B105-0728-43EC-A6EC-A4F905E42154"
Friend Const CControlClockEventID As String = "BC69CA09-E314-4672-B8B1-4B965ED9F962"
Friend Const CControlComboBoxClassID As String = "7B000DC5-7FB3-437A-88D0-6987A2E34BD7"
Friend Const CControlComboBoxInterfaceID As String = "82063A5A-15C0-439C-B656-80BB3CBA76B4"
Friend Const CControlComboBoxEventID As String = "48748401-D249-487D-9B46-8BE52151487D"
Friend Const CControlDisplayColorsClassID As String = "FD89F3F0-D344-478F-85E9-3F2A2A48353D"
Friend Const CControlDisplayColorsInterfaceID As String = "025557D1-1E49-47D0-82C6-1777EF4140A7"
Friend Const CControlDisplayColorsEventID As String = "616BAC13-B265-4AE3-9221-ED8A31F1B480"
Friend Const CControlFrameClassID As String = "7A6E0150-6724-4F6A-834E-66008E504FA4"
Friend Const CControlFrameInterfaceID As String = "2EF8A464-D2B1-4DA0-A6A8-B0C1A7AE3234"
Friend Const CControlFrameEventID As String = "67E98C7B-462A-44C0-B7D2-593AC481F591"
Friend Const CControlGridClassID As String = "148041F7-8773-42C9-A0E8-515C5EA7BF4D"
Friend Const CControlGridInterfaceID As String = "8676D77A-6C8A-49CB-B631-7BCF99866089"
Friend Const CControlGridEventID As String = "13C2C0EE-1732-48A4-A77B-11DC2A202C19"
Friend Const CControlHScrollbarClassID As String = "9A98A313-9E6D-436C-8BFF-27BDF053A106"
Friend Const CControlHScrollbarInterfaceID As String = "727D46C5-BCAE-4E06-B720-94D7B0CD7E8A"
Friend Const CControlHScrollbarEventID As String = "BD9EBA9C-EA05-4785-9293-635026B1D160"
Friend Const CControlLabelClassID As String = "CC1AA988-419C-4D34-9012-8FAB3860E0B5"
Friend Const CControlLabelInterfaceID As String = "F0B821A2-54EF-4952-8868-9EA624F0C460"
Friend Const CControlLabelEventID As String = "F909433B-084E-4AE9-A9AA-AE0470B723E0"
Friend Const CControlOptionButtonClassID As String = "E1B9B7D2-DB1D-4E22-94E7-C42AEAD02D44"
Friend Const CControlOptionButtonInterfaceID As String = "AD16C2E0-5877-407B-8459-42BD5349EE21"
Friend Const CControlOptionButtonEventID As String = "A195C23F-D80C-47F7-99AD-EDA6ED50147E"
Friend Const CControlStatusbarClassID As String = "91A1F1AE-82A0-459F-973A-0BE0CEACACC5"
Friend Const CControlStatusbarInterfaceID As String = "F01EBFED-2991-4813-BD0A-7FF78C5FEF8B"
Friend Const CControlStatusbarEventID As String = "0775F946-6FC6-4CFE-B8DC-57DAF0EB253A"
Friend Const CControlVScrollbarClassID As String = "47CDB519-01E0-4FCF-B0D1-AEEAF8E78869"
Friend Const CControlVScrollbarInterfaceID As String = "CE1AEB68-5D63-46A3-8126-8999C35546FE"
Friend Const CControlVScrollbarEventID As String = "5CEF81DE-9B8B-4A32-9692-C2D2D2E68B5F"
Friend Const CControlWorldGridClassID As String = "0BF84AF8-18AD-46BB-ADFE-6D6516F8D08B"
Friend Const CControlWorldGridInterfaceID As String = "4C7F6597-07BC-4E92-88BC-8EDC7FEB6063"
Friend Const CControlWorldGridEventID As String = "64D062D5-0141-4BC2-A941-D5A9FDFF9261"
''' <summary>
''' This triple is the one named in the ComClass attribute on CVTControlsLib.
''' </summary>
Friend Const CVTControlsLibClassID As String = "3A1E6913-AC63-41A4-BE13-F172FA1C53F5"
Friend Const CVTControlsLibInterfaceID As String = "D89C540E-6358-4DEB-A801-DB3886A0F752"
Friend Const CVTControlsLibEventID As String = "B0D073C0-90A1-4929-A41F-B0ECFD97AC53"
Friend Const CTexturedSquareClassID As String = "CF966287-6F10-41CC-923D-2419BFCDE1E9"
Friend Const CTexturedSquareInterfaceID As String = "9E6FFD13-9595-4FD6-BD45-424188BB7511"
Friend Const CTexturedSquareEventID As String = "BA465FD9-4596-4998-B3A7-6BC244D5B6CC"

''' <summary>
''' These two are single IDs because an interface needs only one identifier, applied through the
''' Guid attribute.
''' </summary>
Friend Const IVTControls_GUID As String = "F9443E09-8447-4A48-86AF-BC1F5EEC08B5"
Friend Const IVTControlsClient_GUID As String = "A257ED5E-7AA4-42FC-B88F-109F097559F6"
End Module
