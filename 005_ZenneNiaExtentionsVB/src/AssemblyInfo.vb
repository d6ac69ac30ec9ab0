' The tests drive the VB forms and controllers through their Friend members.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ZenneNia.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ZenneNia.VB.Tests")>
