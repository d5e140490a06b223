namespace Models.Swagger
{
    /// <summary>
    /// Response body shape for errors in the API documentation.
    /// </summary>
    public struct SwaggerErrorResponse
    {
        /// <summary>
        /// Die Fehlermeldung
        /// </summary>
        public string Message { get; set; }
    }
}
