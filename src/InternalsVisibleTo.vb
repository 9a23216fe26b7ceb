' Lets the test project call the Friend module Program (error report mail).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BoatRaceCom.Tests")>
