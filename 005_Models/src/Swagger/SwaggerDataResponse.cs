namespace Models.Swagger
{
    /// <summary>
    /// Wraps a payload under a data property for documented responses.
    /// </summary>
    public struct SwaggerDataResponse<T>
    {
        /// <summary>
        /// Daten auf Data
        /// </summary>
        public T data { get; set; }
    }
}
