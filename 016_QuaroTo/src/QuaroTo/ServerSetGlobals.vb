' Holds three Friend fields shared across the assembly: a server set, a sync database and a
' service set, each Nothing until assigned.
Imports LandaRia
Imports ElvaVo
Imports CLS = SPIComServiceSetLib.ComServiceSet
Imports EWS = System.Text.Encoding
Imports G = LandaRia.MELRADEXGlobal
Imports SPIComServiceSetLib
Imports SyncSQLDBLib
Imports STD = ElvaVo
Imports A2 = SPILicenseLib.MELRADEXLic
Imports ValriRiaLib

Namespace QuaroTo
Module ServerSetGlobals

    Friend g_ServerSet As MELRADEXServerSet 
    Friend g_SyncDB As SyncSQLDB
    Friend g_ServiceSet As ComServiceSet 
End Module
End Namespace
