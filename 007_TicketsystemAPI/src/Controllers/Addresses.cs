using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Swashbuckle.AspNetCore.Annotations;
using Models.Address;
using Models.Swagger;
using Services;

namespace TicketsystemAPI.Controllers
{

    /// <summary>
    /// Alle Adress-URLs
    /// </summary>
    [Route("api/[controller]")]
    [ApiVersion("1.0")]
    [ApiController]
    [Authorize(Roles = "employee")]
    public class Addresses : ControllerBase
    {
        /// <summary>
        /// Supplied by dependency injection. Every endpoint here only forwards to this manager and
        /// turns its QueryResponse into a result with handleQueryResponse, so status codes and
        /// error bodies are decided by the manager, not here.
        /// </summary>
        public AddressManager AddressManager { get; }

        /// <summary>
        /// Constructer
        /// </summary>
        /// <param name="addressManager"></param>
        public Addresses(AddressManager addressManager)
        {
            // ASP.NET Core creates a controller per request, so this reference is the only state
            // the controller holds.
            this.AddressManager = addressManager;
        }


        /// <summary>
        /// Gibt alle AdressenTicketsystem der AdressenManagement-Datenbank/API zurück
        /// </summary>
        /// <param name="searchText">Wonach soll Adressen gesucht werden?</param>
        /// <param name="limit">Wie viele Adressen sollen maximal zurück gegeben werden?</param>
        /// <param name="offset">Wie viele Adressen sollen übersprungen werden, kann für Pagination benutzt werden?</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Gibt alle Adressen in der Basisvariante", Tags = ["Adressen"])]
        [SwaggerResponse(StatusCodes.Status200OK, "Liste der Adressen", typeof(SwaggerDataResponse<AddressBase[]>))]
        [HttpGet]
        public async Task<IActionResult> getAllBaseAddresses(
            [FromQuery, SwaggerParameter("Suchtext für Adressen", Required = true)] string searchText,
            [FromQuery, SwaggerParameter("Wie viele Adressen maximal zurückgegeben werden. Default 50 ", Required = false)] int limit = 0,
            [FromQuery, SwaggerParameter("Wie viele Adressen übersprungen werden sollen. Default 0", Required = false)] int offset = 0)
        {
            // searchText is marked as required in the Swagger text. limit and offset arrive as 0
            // when omitted and are passed on unchanged, so any default page size has to come from
            // the manager.
            var l = await this.AddressManager.getAllBaseAddresses(searchText, limit, offset);
            return l.handleQueryResponse();
        }

        /// <summary>
        /// Anlegen einer Adresse
        /// </summary>
        /// <param name="address">Adresse in der Basisvariante</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Erstellt eine neue Adresse", Tags = ["Adressen"])]
        [SwaggerResponse(StatusCodes.Status201Created, "Erstellte Adresse", typeof(SwaggerDataResponse<Models.Address.Address>))]
        [HttpPost]
        public async Task<IActionResult> createAddress([FromBody, SwaggerParameter("Adresse die angelegt werden soll")] Models.Address.Address address)
        {
            // The body is the full Address model. Whether the client gets the documented 201
            // depends on the response type the manager reports.
            var l = await this.AddressManager.createAddress(address);
            return l.handleQueryResponse();
        }

        /// <summary>
        /// Updaten einer Adresse.
        /// Id und Managerid muss gleich sein.
        /// </summary>
        /// <param name="address">Zu updatende Adresse in der Basisvariante</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Updatet eine bestehende Adresse", Tags = ["Adressen"])]
        [SwaggerResponse(StatusCodes.Status200OK, "geupdatete Adresse", typeof(SwaggerDataResponse<Models.Address.Address>))]
        [HttpPut]
        public async Task<IActionResult> updateAddress([FromBody, SwaggerParameter("Adresse die geupdatet werden soll")] Models.Address.Address address)
        {
            // Any check that id and manager id match happens inside updateAddress. The controller
            // passes the body through as it is.
            QueryResponse<Models.Address.Address> l = await this.AddressManager.updateAddress(address);
            return l.handleQueryResponse();
        }

        /// <summary>
        /// Löschen einer Adresse
        /// </summary>
        /// <param name="id">Id der zulöschenden Adresse</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Setzt eine bestehende Adresse auf Art 255", Tags = ["Adressen"])]
        [SwaggerResponse(StatusCodes.Status200OK, "erfolgreich gelöscht", typeof(SwaggerDataResponse<Models.Address.Address>))]
        [HttpDelete("{id}")]
        public async Task<IActionResult> deleteAddress([FromRoute, SwaggerParameter("Adresse die gelöscht werden soll")] int id)
        {
            // Only the route id is forwarded. What deleting means for the stored address is
            // decided by deleteAddress.
            var l = await this.AddressManager.deleteAddress(id);
            return l.handleQueryResponse();
        }

        /// <summary>
        /// Gibt alle Informationen zu einer Adresse zurück
        /// </summary>
        /// <param name="addressid">Id der Adresse</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Gibt alle Informationen einer Adresse zurück", Tags = ["Adressen"])]
        [SwaggerResponse(StatusCodes.Status200OK, "Informationen der Adresse", typeof(SwaggerDataResponse<Models.Address.Address>))]
        [SwaggerResponse(StatusCodes.Status404NotFound, "Angebene Adresse existiert nicht", typeof(SwaggerErrorResponse))]
        [HttpGet("{addressid}")]
        public async Task<IActionResult> getSingleAddress([FromRoute, SwaggerParameter("Id der Adresse; managerId wenn Anbindung besteht")] int addressid)
        {
            // The route value is forwarded as a single id. Whether it is read as a ticket-system
            // id or a manager id is up to getSingleAddresses. The documented 404 can only come
            // from the response type the manager returns.
            var l = await this.AddressManager.getSingleAddresses(addressid);
            return l.handleQueryResponse();
        }

        /// <summary>
        /// Gibt alle Kontaktpersonen einer Adresse zurück.
        /// </summary>
        /// <param name="addressid">Id der Adresse worin gesucht werden soll</param>
        /// <param name="searchText">Suchtext</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Gibt alle Kontaktpersonen einer Adresse zurück.", Tags = ["Adressen Kontaktpersonen"])]
        [SwaggerResponse(StatusCodes.Status200OK, "Liste alle Kontaktpersonen", typeof(SwaggerDataResponse<ContactPerson[]>))]
        [HttpGet("contactpersons/{addressid}")]
        public async Task<IActionResult> getAllBaseContactPersons(
            [FromRoute, SwaggerParameter("Id der Adresse ", Required = true)] int addressid,
            [FromQuery, SwaggerParameter("Suchtext für Kontaktpersonen", Required = false)] string searchText = "")
        {
            // When the query parameter is absent, searchText is passed as an empty string rather
            // than left out.
            QueryResponse<ContactPerson[]> l = await this.AddressManager.getAllBaseContactPerson(addressid, searchText);
            return l.handleQueryResponse();
        }

        /// <summary>
        /// Bearbeiten einer Kontaktperson
        /// </summary>
        /// <param name="contactPerson">Kontaktperson in der Vollvariante</param>
        /// <param name="addressId">Adresse worin sich die Kontaktperson befindet</param>
        /// <param name="url">Host URL</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Bearbeiten einer Kontaktperson", Tags = ["Adressen Kontaktpersonen"])]
        [SwaggerResponse(StatusCodes.Status200OK, "Kontaktperson mit eventueller erzeugten Ticketsystem ID", typeof(SwaggerDataResponse<ContactPerson>))]
        [SwaggerResponse(StatusCodes.Status404NotFound, "Angegeben Kontaktperson nicht gefunden", typeof(SwaggerErrorResponse))]
        [HttpPut("contactpersons")]
        public async Task<IActionResult> updateContactPerson(
            [FromBody, SwaggerRequestBody("Kontaktperson die geupdatet werden soll", Required = true)] ContactPerson contactPerson,
            [FromQuery, SwaggerParameter("Id der Adresse wo Person hinzugefügt werden soll")] int addressId = 0,
            [FromQuery, SwaggerParameter("URL des Servers von wo die Anfrage kommt", Required = false)] string url = "")
        {
            // Updating and adding share saveContactPerson. Here the address id comes from the
            // query and is 0 when omitted, and url is handed to the manager unchanged.
            var l = await this.AddressManager.saveContactPerson(contactPerson, addressId, url);
            return l.handleQueryResponse();
        }

        /// <summary>
        /// Hinzufügen einer Kontaktperson
        /// </summary>
        /// <param name="contactPerson">Kontaktperson, welche in der Adressen-Datenbank geupdatet werden soll</param>
        /// <param name="managerAddressId">Adresse worin sich die Kontaktperson befindet</param>
        /// <param name="url">Host URL</param>
        /// <returns></returns>
        [SwaggerOperation(Summary = "Hinzufügen einer Kontaktperson", Tags = ["Adressen Kontaktpersonen"])]
        [SwaggerResponse(StatusCodes.Status201Created, "Kontaktperson mit eventueller erzeugten Ticketsystem ID", typeof(SwaggerDataResponse<ContactPerson>))]
        [SwaggerResponse(StatusCodes.Status404NotFound, "Angegeben Adresse nicht gefunden", typeof(SwaggerErrorResponse))]
        [HttpPost("contactpersons/{managerAddressId}")]
        public async Task<IActionResult> addContactPerson(
            [FromBody, SwaggerRequestBody("Kontaktperson die hinzugefügt werden soll", Required = true)] ContactPerson contactPerson,
            [FromRoute, SwaggerParameter("Id der Adresse wo Person hinzugefügt werden soll")] int managerAddressId,
            [FromQuery, SwaggerParameter("URL des Servers von wo die Anfrage kommt")] string url = "")
        {
            // This is the same call as the update endpoint, but the address id is a required route
            // value. An id of 0 only arrives here if the client sends it.
            var l = await this.AddressManager.saveContactPerson(contactPerson, managerAddressId, url);
            return l.handleQueryResponse();
        }

    }
}
