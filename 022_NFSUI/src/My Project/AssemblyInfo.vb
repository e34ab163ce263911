<Assembly: Runtime.CompilerServices.InternalsVisibleTo("NFSUI.Tests")>
