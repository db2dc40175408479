' The setup's tests reach its Friend classes.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("App.Tests")>
