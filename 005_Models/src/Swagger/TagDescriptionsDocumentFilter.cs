/*
 * Swagger document filter that replaces the generated document's tag list with a fixed set of
 * German tag names and descriptions.
 */
using Microsoft.OpenApi.Models;
using Swashbuckle.AspNetCore.SwaggerGen;
using System.Collections.Generic;

namespace Models.Swagger
{
    public class TagDescriptionsDocumentFilter : IDocumentFilter
    {
        public void Apply(OpenApiDocument swaggerDoc, DocumentFilterContext context)
        {
            // Assigning a new list discards any tags added before, so only these thirteen appear
            // in the document's top-level tag list, in this order. Operations keep the tags they
            // carry. A name here only supplies a description when it matches an operation's tag
            // exactly, character for character.
            swaggerDoc.Tags = new List<OpenApiTag>
            {
                new OpenApiTag { Name = "Authentifizierung", Description = "Die Authentifizierung eines Benutzers" },
                new OpenApiTag { Name = "Allgemeine Ticketinformationen", Description = "Zustände die angenommen werden können" },
                new OpenApiTag { Name = "Tickets", Description = "Erstellt oder gibt Tickets" },
                new OpenApiTag { Name = "Arbeitsschritte", Description = "Arbeitsschritte der einzelnen Tickets" },
                new OpenApiTag { Name = "Arbeitsschritte Einträge", Description = "Einträge der Arbeitsschritte" },
                new OpenApiTag { Name = "Tätigkeiten", Description = "Tätigkeiten von Arbeitsschritten" },
                new OpenApiTag { Name = "Zeiten", Description = "Zeiten von Arbeitsschritten oder alle laufenden Zeiten" },
                new OpenApiTag { Name = "Anhänge", Description = "Dateien oder mit Manager-Anbindung auch Artikel" },
                new OpenApiTag { Name = "Termine", Description = "Termine die Arbeitsschritten zugeordnet sind" },
                new OpenApiTag { Name = "Artikel", Description = "Alles rund um Artikel" },
                new OpenApiTag { Name = "Adressen", Description = "Alles rund um Adressen" },
                new OpenApiTag { Name = "Adressen Kontaktpersonen", Description = "Kontaktpersonen der Adressen" },
                new OpenApiTag { Name = "Quicksearch", Description = "Surcht alle einträge der Arbeitsschritte" },
            };
        }
    }
}
