' The test assembly builds server items the way MELRADEXServerSet.CreateServerItem does (Friend constructor).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("QuaroTo.Tests")>
