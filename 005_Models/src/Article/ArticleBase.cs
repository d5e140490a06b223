/*
 * Holds one article's data for the API as a struct, so assigning or passing it copies every field.
 * The Swagger attributes set which fields appear only in responses and which only in requests.
 */
using Swashbuckle.AspNetCore.Annotations;

namespace Models.Article
{
    /// <summary>
    /// Infos zu einem Artikel
    /// </summary>
    public struct ArticleBase
    {
        /// <summary>
        /// ReadOnly marks the Id in the schema as response-only, so clients are not expected to
        /// send it.
        /// </summary>
        [SwaggerSchema(ReadOnly = true, Description = "Id des Artikels in Manager")]
        public int Id { get; set; }

        [SwaggerSchema(Description = "Artikelnummer in Manager")]
        public string Number { get; set; }

        [SwaggerSchema(Description = "EANNummer in Manager")]
        public string EAN { get; set; }

        [SwaggerSchema(Description = "Bezeichnung in Manager")]
        public string Description { get; set; }

        [SwaggerSchema(Description = "VK1 in Manager")]
        public double Vk1 { get; set; }

        [SwaggerSchema(Description = "VK2 in Manager")]
        public double Vk2 { get; set; }

        /// <summary>
        /// WriteOnly marks this as request-only in the schema, as is ToCalculate below.
        /// </summary>
        [SwaggerSchema(WriteOnly = true, Description = "angegeben Anzahl")]
        public double Quantity { get; set; }

        [SwaggerSchema(WriteOnly = true, Description = "Soll Artikel berechnet werden")]
        public bool ToCalculate { get; set; }

        [SwaggerSchema(Description = "Id des Anhangs des Worksteps")]
        public int IdInWorkstep { get; set; }
    }
}
