' The client's tests reach its service clients and settings, which are Friend.
<Assembly: Runtime.CompilerServices.InternalsVisibleTo("ZenroRo.WellaVan.Transfer.Client.Tests")>
