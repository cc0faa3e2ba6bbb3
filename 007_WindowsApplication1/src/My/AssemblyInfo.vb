' The tests (007_WindowsApplication1/tests) call the Friend classes and modules of the alert client.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("WindowsApplication1.Tests")>
