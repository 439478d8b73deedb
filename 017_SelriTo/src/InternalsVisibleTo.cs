[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SelriTo.Tests")]
