// Stand-in for the interop of the ExenetComDatabase COM library: the connection type that ConceptComTimeSurvey names.
namespace ExenetComDatabase
{
    public interface xnConnection
    {
    }
}
