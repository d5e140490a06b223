/*
 * Lists the result categories a service call can report.
 */
namespace Services
{
    public enum ResponseType
    {
        OK,
        Created,
        BadRequest,
        Unauthorized,
        NotFound,
        Conflict,
        Forbidden,
        ServerError
    }
}
