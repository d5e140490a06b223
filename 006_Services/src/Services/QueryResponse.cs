using Microsoft.AspNetCore.Mvc;

namespace Services
{
    /// <summary>
    /// Result of a service call: whether it worked, its outcome category, a message for the user
    /// and the data. <see cref="handleQueryResponse"/> turns it into the HTTP answer.
    /// </summary>
    public class QueryResponse<T>
    {
        public bool Success { get; set; }
        public ResponseType ResponseType { get; set; }
        public string? Message { get; set; }
        public T? Data { get; set; }

        public QueryResponse() { }

        public QueryResponse(bool success, string message)
            : this(success, success ? ResponseType.OK : ResponseType.BadRequest, message) { }

        public QueryResponse(bool success, ResponseType responseType, string? message = null)
        {
            Success = success;
            ResponseType = responseType;
            Message = message;
        }

        public QueryResponse(ResponseType responseType)
            : this(responseType is ResponseType.OK or ResponseType.Created, responseType) { }

        public QueryResponse(ResponseType responseType, T? data) : this(responseType)
        {
            Data = data;
        }

        /// <summary>
        /// The HTTP answer: the status named by <see cref="ResponseType"/>, with <c>{ data }</c> on
        /// success and <c>{ Message, data }</c> otherwise.
        /// </summary>
        public IActionResult handleQueryResponse()
        {
            int status = ResponseType switch
            {
                ResponseType.OK => 200,
                ResponseType.Created => 201,
                ResponseType.BadRequest => 400,
                ResponseType.Unauthorized => 401,
                ResponseType.Forbidden => 403,
                ResponseType.NotFound => 404,
                ResponseType.Conflict => 409,
                _ => 500
            };
            object body = Success ? new { data = Data } : new { Message, data = Data };
            return new ObjectResult(body) { StatusCode = status };
        }
    }
}
