' The capture sources' story readers (GetNewStoriesAsync) are Friend: the project's tests and the
' README's example program call them directly, without a news database to write stories to.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BackEnd.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("ReadRssExample")>
