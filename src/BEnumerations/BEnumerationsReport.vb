' Declares report options as enumerations: file formats, months, frequencies, frame profiles,
' monitor resolutions and CRUD action types. Most members carry explicit values, so numbers that
' are stored or passed stay fixed. System.ComponentModel is imported for the Description
' attributes on the CRUD actions.
Imports System.ComponentModel

Namespace BEnumerations

  Public Enum eFileFormat
    XLS = 1
    XLSB = 2
    XLSM = 3
    XLSX = 4
    CSV = 5
    TXT = 6
  End Enum

  Public Enum eMonths
    JAN = 1
    FEB = 2
    MAR = 3
    APR = 4
    MAY = 5
    JUN = 6
    JUL = 7
    AUG = 8
    SEP = 9
    OCT = 10
    NOV = 11
    DEC = 12
  End Enum

  Public Enum eFrequency
    MONTHLY = 1
    BIMONTHLY = 2
    QUARTERLY = 4
    CUSTOM = 6
    SEMESTRIAL = 12
    YEARLY = 24
    UNIQUE = 99
    WEEKLY = 200
  End Enum


  Public Enum eFrameProfiles
    SINGLE_OVERVIEW = 0
    SINGLE_CHART = 1
    SINGLE_RFM = 2
    BLACK_FRIDAY = 3
    FROM_MONTH_TO_MONTH = 4
    VAL_DYNAMIC_CHART = 5
    EUSERLIST = 6
  End Enum


  Public Enum eResolutionMonitor

    R_640X480px = 1

    R_800X600px = 2

    R_1024X768pxXW5 = 3

    R_1600X1200px = 4

    R_1680X1050px = 5

    R_1920X1080px = 6

    R_1650X1080px = 7
  End Enum


  ''' <summary>
  ''' Edit, Delete and Check take 2, 3 and 4 by following Add = 1; None carries no Description.
  ''' </summary>
  Public Enum eCrudActionType
    None = 0
    <Description("ADD")>
    Add = 1
    <Description("EDIT")>
    Edit
    <Description("DELETE")>
    Delete
    <Description("CHECK")>
    Check
  End Enum
End Namespace
