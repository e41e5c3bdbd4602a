''' <summary>
''' Declares date-part description kinds, plus delegates that take a text line or a work object.
''' </summary>
Public Enum DescriptionTypeEnum
  FULL
  TIMEOFDAY
  SECONDS
  MINUTES
  HOURS
  DAYOFWEEK
  MONTH
  DAYOFMONTH
  YEAR
End Enum

Public Delegate Sub OutputHandler(ByVal text As String)

Public Delegate Sub WorkDelegate(ByVal WorkObject As Object)
