' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the types
' that part 009 (the news library) uses from it.
Namespace GaldeLio.MyriadCore6
End Namespace
