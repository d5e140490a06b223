/*
 * Serves general endpoints under "api": a customer identifier built from licensing settings, the
 * configuration the web client needs, and an HTML template for ticket reports. Settings are read
 * two ways: through the injected IConfiguration directly, and through AppSettingsHelper, which
 * takes a default for missing keys. The license object decides whether the customer-login feature
 * is available. The report endpoint reads two files from the Assets folder under the application
 * base directory and answers NotFound through QueryResponse if either is missing. Unlike the other
 * controllers, this class declares no role requirement.
 */
using TelviMex.Basic;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.AspNetCore.Hosting;
using Models;
using Models.Interfaces;
using Swashbuckle.AspNetCore.Annotations;
using System.Text.Json.Nodes;
using Services;
using Models.Swagger;
using TelviMex.Basic.DTO.Settings;

namespace TicketsystemAPI.Controllers;

/// <summary>
/// Allgemeine URLs
/// </summary>
[Route("api")]
[ApiVersion("1.0")]
[ApiController]
public class Default : ControllerBase
{

    /// <summary>
    /// Ticketsystem Konfigurationen
    /// </summary>
    public IConfiguration Configuration { get; }

    /// <summary>
    /// Ticketsystem Lizenz
    /// </summary>
    public ILicense License { get; }
    /// <summary>
    /// Reads typed app settings with a fallback default; used for the license key, the standalone
    /// flags, the desktop path and the customer-mail state.
    /// </summary>
    public AppSettingsHelper AppSettingsHelper { get; }

    /// <summary>
    /// Konstruktor
    /// </summary>
    /// <param name="configuration">Konfigurationen</param>
    /// <param name="license">Ticketsystem-Lizenz</param>
    public Default(IConfiguration configuration,
      ILicense license,
      AppSettingsHelper appSettingsHelper)
    {
        this.License = license;
        this.AppSettingsHelper = appSettingsHelper;
        this.Configuration = configuration;
    }

    /// <summary>
    /// Gibt aus der Lizenz den Kunden-Idenifier zurück
    /// </summary>
    /// <returns></returns>
    /// <response code="200">identifier des Lizenzschlüssels</response>
    [SwaggerOperation(Summary = "Gibt Identifier der hinterlegten Lizenz zurück", Tags = ["Standart"])]
    [SwaggerResponse(StatusCodes.Status200OK, "identifier des Lizenzschlüssels", typeof(CompanyIdentifier))]
    [HttpGet]
    public IActionResult getCompanyIdentifier()
    {

        // The license key wins; only when it is null or empty does the identifier come from the
        // standalone customer setting instead.
        var licKey = AppSettingsHelper.ReadAppSetting<string>("LicenseKey", "");
        if (!string.IsNullOrEmpty(licKey))
        {
            return this.Ok(new CompanyIdentifier { companyIdentifier = Helper.createMD5Hash(licKey) });
        }
        else
        {
            // Also read with an empty default, so the hash helper receives whatever is stored
            // here.
            var stripeCustomerId = AppSettingsHelper.ReadAppSetting<string>("Standalone:Stripe:customer", "");
            return this.Ok(new CompanyIdentifier { companyIdentifier = Helper.createMD5Hash(stripeCustomerId) });
        }
    }

    /// <summary>
    /// Liest die Kundenkonfigurationen aus
    /// </summary>
    /// <returns></returns>
    /// <response code="200">Konfigurationen der Kunden</response>
    [SwaggerOperation(Summary = "Gibt alle eingetragenen Kunden-URLs zurück", Tags = ["Standart"])]
    [SwaggerResponse(StatusCodes.Status200OK, " Kunden-URLs", typeof(WebConfig))]
    [HttpGet("config")]
    public IActionResult getWebSettings()
    {
        WebConfig webConfig = new WebConfig();
        // Binds the "Konfiguration" section, including non-public setters, before the computed
        // fields below are set, so those fields replace any same-named values from the section.
        this.Configuration.GetSection("Konfiguration").Bind(webConfig, c => c.BindNonPublicProperties = true);
        webConfig.Version = "1.9.0";
        webConfig.VersionCode = "010424";
        webConfig.isStandalone = AppSettingsHelper.ReadAppSetting<bool>("Standalone:isStandalone", false);
        // True only when a non-empty "manager" connection string is configured.
        webConfig.hasManagerConnection = !string.IsNullOrEmpty(this.Configuration.GetValue<string>("ConnectionStrings:manager"));
        webConfig.hasDesktopPfad = !string.IsNullOrEmpty(AppSettingsHelper.ReadAppSetting<string>("TicketsystemDesktopPath", ""));
        webConfig.OpenAiActive = PublicSettings.Instance.OpenAI.Aktiviert;
        webConfig.CustomerMailSend = AppSettingsHelper.ReadAppSetting<Models.User.CustomerLoginMailSendState>("CustomerLogin:SendMail", Models.User.CustomerLoginMailSendState.REQUEST);
        // Standalone mode needs only the license feature. Otherwise CustomerLogin:withLogin must
        // be true as well. For example, with the setting false and the feature active, a
        // non-standalone install gets false.
        webConfig.hasCustomerLogin = webConfig.isStandalone ? License.isFeatureActive(Features.multiMandant_Customer) :
                                                                this.Configuration.GetValue<bool>("CustomerLogin:withLogin") && License.isFeatureActive(Features.multiMandant_Customer);
        return this.Ok(webConfig);
    }

    /// <summary>
    /// Gibt einen vorgefertigten HTML-Template zurück für die Ticket-Berichte.
    /// </summary>
    /// <returns>HTML-Ticketbericht-Template mit dynamischen Logopfad</returns>
    /// <response code="200">HTML-Ticketbericht-Template</response>
    [SwaggerOperation(Summary = "Gibt einen Ticketreport-Template zurück", Tags = ["Standart"])]
    [SwaggerResponse(StatusCodes.Status200OK)]
    [HttpGet("ticketreport")]
    public async Task<IActionResult> getTicketReportTemplate()
    {
        string html;
        string templatePath = Path.Combine(AppContext.BaseDirectory, "Assets", "ticket_report_template.html");

        // Stops early when the template is absent; the message includes the full path that was
        // checked.
        if (!System.IO.File.Exists(templatePath))
        {
            return new QueryResponse<object>(false, ResponseType.NotFound,
                $"Die Template-Datei konnte leider nicht gefunden werden. Bitte wenden Sie sich an den Administrator. ({templatePath})")
                .handleQueryResponse();
        }
        else
        {
            html = await System.IO.File.ReadAllTextAsync(templatePath);
        }

        string logoFilepath = Path.Combine(AppContext.BaseDirectory, "Assets", "logo.png");

        string base64string;
        // The logo is required: if it is missing, the whole request fails rather than returning
        // the template without an image.
        if (System.IO.File.Exists(logoFilepath))
        {
            byte[] imageArray = await System.IO.File.ReadAllBytesAsync(logoFilepath);
            base64string = Convert.ToBase64String(imageArray);
        }
        else
        {
            return new QueryResponse<object>(false, ResponseType.NotFound,
                "Das Logo Ihres Unternehemens konnte leider nicht gefunden werden. Bitte wenden Sie sich an den Administrator.")
                .handleQueryResponse();
        }

        // Replaces every {{LOGOPATH}} placeholder with a base64 data URI, so the returned HTML
        // carries the logo inline and needs no separate file request.
        html = html.Replace("{{LOGOPATH}}", "data:image/png;base64," + base64string);

        // The HTML is wrapped in an object with a single html property, not returned as raw text.
        return new QueryResponse<object>(ResponseType.OK, new { html = html }).handleQueryResponse();
    }
}
