' The tests reach the Friend licence state (AppLicense) to open the gate in their fixture.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ZaltaLor.Tests")>
