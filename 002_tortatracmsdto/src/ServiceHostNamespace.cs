// The files name the older ServiceStack.ServiceHost namespace; ServiceStack.Interfaces 4.0.56 keeps
// Route, Api and ApiMember in ServiceStack (imported project-wide), so this one is empty.
namespace ServiceStack.ServiceHost { }
