/*
 * Sets up the web API's dependency-injection container and its HTTP request pipeline.
 * ConfigureServices reads the settings, decrypting the connection string and JWT secret when
 * "Encrypted" is set, and points the shared Ticket database settings at MySQL or MSSQL. It
 * registers the managers, background services, Swagger, API versioning, CORS and SignalR, and adds
 * JWT bearer authentication only under the license/standalone condition. Configure then builds the
 * middleware chain in order: setup check and index.html fallback, static files, routing, CORS,
 * authentication, authorization and endpoints. After that it creates the database columns and can
 * announce the server on the local network.
 */
using TelviMex.Basic.Daten;


using TelviMex.Basic.Logic.Ticket;
using Makaretu.Dns;
using Microsoft.AspNetCore.Authentication.JwtBearer;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.ApplicationModels;
using Microsoft.AspNetCore.Mvc.Versioning;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Extensions.FileProviders;
using Microsoft.Extensions.Primitives;
using Microsoft.IdentityModel.Tokens;
using Microsoft.OpenApi.Models;
using Models;
using Models.Interfaces;
using Models.Swagger;
using Services;
using Services.policy;
using Services.Scheduler;
using System.Text;
using System.Text.Json;

using TelviMex.Basic;
using Services.SQL;
using Services.HostedServices;

namespace TicketsystemAPI
{
    public class Startup
    {
        public Startup(IConfiguration configuration)
        {
            Configuration = configuration;
        }

        public IConfiguration Configuration { get; }

        /// <summary>
        /// Diese Methode wird aufgerufen um interne Services zur Verfügung zu stellen/hinzuzufügen
        /// </summary>
        /// <param name="services">Service-Collection Objekt </param>
        public void ConfigureServices(IServiceCollection services)
        {
            services.AddControllers();


            AppSettingsHelper settings = new AppSettingsHelper(this.Configuration);

            string ticketConnString = settings.ReadAppSetting("ConnectionStrings:ticketsystem", "");
            string jwtSecret = settings.ReadAppSetting("JwtConfig:Secret", "");
            bool IsEncrypted = settings.ReadAppSetting("Encrypted", false);
            // When "Encrypted" is true, both values are decrypted here, so the database singletons
            // and the JWT signing key below receive the plain values.
            if (IsEncrypted)
            {
                ticketConnString = AppSettingsHelper.GetDecryptedAppSetting(ticketConnString);
                jwtSecret = AppSettingsHelper.GetDecryptedAppSetting(jwtSecret);
            }
            // Initialisiert das Basis-Projekt
            PublicSettings.Initialize(
                settings.ReadAppSetting<bool>("Standalone:isStandalone", false)
                ? Directory.GetCurrentDirectory()
                : Path.Combine(settings.ReadAppSetting("TicketsystemDesktopPath", ""), "Einstellungen")
            );

            // The comparison is exact and case-sensitive: only "MSSQL" selects MSSQL, and any
            // other value, such as "mssql", selects MySQL.
            TelviMex.Basic.Daten.db.Ticket.ConnectionType = settings.ReadAppSetting("TicketsystemDBTypes", "MYSQL") == "MSSQL" ?
                Database.ConnectionTypes.MSSQL : Database.ConnectionTypes.MYSQL;
            TelviMex.Basic.Daten.db.Ticket.ConnectionString = ticketConnString;

            // Both database singletons get the same connection string, and the ISQL factory below
            // picks one of them; a factory singleton is only constructed when something resolves
            // it.
            services.AddSingleton<MYSQL>(x => new MYSQL(ticketConnString, x));
            services.AddSingleton<MSSQL>(x => new MSSQL(ticketConnString, x));
            // The same choice as for Ticket above: only the exact value "MSSQL" resolves MSSQL;
            // anything else, including a missing key, resolves MySQL.
            services.AddSingleton<ISQL>(provider => Configuration.GetSection("TicketsystemDBTypes").Value == "MSSQL" ? provider.GetRequiredService<MSSQL>() : provider.GetRequiredService<MYSQL>());



            services.AddSingleton<UserManager>();
            services.AddSingleton<Helper>();
            services.AddSingleton<TicketManager>();
            services.AddSingleton<ArticleManager>();
            services.AddSingleton<TicketEditInfoManager>();
            services.AddSingleton<AddressManager>();
            services.AddSingleton<Files>();
            // ServerConfigManager is scoped, unlike its neighbours, so each request gets its own
            // instance; a singleton must not take it as a constructor dependency.
            services.AddScoped<ServerConfigManager>();
            services.AddSingleton<Notification>();
            services.AddSingleton<BoardManager>();
            services.AddSingleton<TicketSaveManager>();
            services.AddSingleton<TicketTimelineManager>();
            services.AddSingleton<TicketNumberManager>();
            services.AddSingleton<AppSettingsHelper>();
            services.AddSingleton<License>();
            services.AddSingleton<CustomerLoginService>();
            services.AddSingleton<EmailManager>();
            services.AddSingleton<LicenseStripe>();
            services.AddSingleton<OpenAiManager>();
            // Transient like every hub: SignalR sets the caller's context on each instance it uses.
            services.AddTransient<WebSocketApiController.WebSocketConnection>();
            // A missing "Standalone:isStandalone" key reads as false, so License is used unless
            // standalone mode is switched on explicitly, in which case LicenseStripe is used.
            services.AddSingleton<ILicense>(builder => Configuration.GetValue<bool>("Standalone:isStandalone") == false
                ? builder.GetRequiredService<License>()
                : builder.GetRequiredService<LicenseStripe>());
            services.AddSingleton<Mail>();
            // As an IAuthorizationHandler it is run by the authorization service whenever
            // requirements are evaluated, such as those of the "CanCustomerAccess" policy added
            // below.
            services.AddSingleton<IAuthorizationHandler, CustomerPolicy>();
            // Hosted services are started with the host and keep running in the background until
            // it stops; the same applies to AutomatedReminderService.
            services.AddHostedService<DesktopNotifications>();
            services.AddSingleton<PaymentService>();
            services.AddSingleton<IHttpContextAccessor, HttpContextAccessor>();
            services.AddHostedService<AutomatedReminderService>();
            services.AddProblemDetails();

            services.AddSwaggerGen(c =>
            {

                c.SwaggerDoc("v1", new OpenApiInfo
                {
                    Title = "TicketsystemAPI",
                    Version = "v1",
                    Description = "Die Dokumentation des REST-Servers für das SYRINEX-Ticketsystem"
                });
                c.EnableAnnotations();

                // Type Http with scheme "bearer" makes Swagger UI put "Bearer " in front of the
                // entered token itself, which is why the description says to leave it out; the
                // reference Id "Bearer" is also the key used at registration.
                var securityScheme = new OpenApiSecurityScheme
                {
                    Scheme = "bearer",
                    BearerFormat = "JWT",
                    Name = "JWT Authentication",
                    In = ParameterLocation.Header,
                    Type = SecuritySchemeType.Http,
                    Description = "Die JWT Authentifizierungs-Header verwendet das Bearer-Schema. \r\n\r\n Geben Sie Ihren JWT token an OHNE vor dem Token 'Bearer' zu schreiben",
                    Reference = new OpenApiReference
                    {
                        Id = JwtBearerDefaults.AuthenticationScheme,
                        Type = ReferenceType.SecurityScheme
                    }
                };
                c.AddSecurityDefinition(securityScheme.Reference.Id, securityScheme);
                c.OperationFilter<BasicAuthOperationsFilter>();
                c.DocumentFilter<TagDescriptionsDocumentFilter>();
            });

            // GetValue<string> returns null for a missing key, and null differs from "", so a
            // missing LicenseKey also enables authentication. Only an explicit empty value without
            // standalone mode skips this block, and then the JWT singleton is not registered
            // either.
            if (Configuration.GetValue<string>("LicenseKey") != "" || Configuration.GetValue<bool>("Standalone:isStandalone")) // wenn ein Lizenzschlüssel angegeben ist aktiviere die Bearer Authentifizierung
            {


                services.AddAuthentication(options =>
                {
                    options.DefaultAuthenticateScheme = "Bearer";
                    options.DefaultChallengeScheme = "Bearer";
                })
               .AddJwtBearer(options =>
               {
                   // The signing key is the ASCII bytes of the secret after any decryption above;
                   // tokens must be signed with this same key to validate.
                   var key = Encoding.ASCII.GetBytes(jwtSecret);
                   options.RequireHttpsMetadata = false;
                   options.SaveToken = true;
                   // Issuer and audience are not checked, only the signature and lifetime; a
                   // ClockSkew of zero rejects a token at the exact moment it expires instead of
                   // allowing the default five minutes.
                   options.TokenValidationParameters = new TokenValidationParameters
                   {
                       ValidateIssuerSigningKey = true,
                       IssuerSigningKey = new SymmetricSecurityKey(key),
                       ValidateIssuer = false,
                       ValidateAudience = false,
                       ClockSkew = TimeSpan.Zero
                   };
                   options.Events = new JwtBearerEvents
                   {
                       OnMessageReceived = context =>
                       {
                           // WebSocket clients cannot send an Authorization header, so SignalR
                           // passes the token as "access_token" in the query string. It is taken
                           // only for paths under /api/ws, matching the hub at 288:
                           // "/api/ws/negotiate?access_token=abc" uses "abc", while
                           // "/api/tickets?access_token=abc" ignores it.
                           var accessToken = context.Request.Query["access_token"];
                           var path = context.HttpContext.Request.Path;


                           if (!string.IsNullOrEmpty(accessToken) &&
                               path.StartsWithSegments("/api/ws"))
                           {
                               context.Token = accessToken;
                           }
                           return Task.CompletedTask;
                       },
                   };
               });

                services.AddAuthorization(options =>
                {
                    options.AddPolicy("CanCustomerAccess", policyBuilder =>
                    {
                        policyBuilder.AddRequirements(new CustomerRequirements());
                    });
                });

                services.AddSingleton<JWT>(Configuration.GetSection("JwtConfig").Get<JWT>());
            }

            // API Version Config einschalten
            services.AddApiVersioning(config =>
            {
                // Requests without a version are treated as 1.0. A version may come from the
                // "X-Version" header or the "v" query parameter (e.g. "?v=1.0"), and responses
                // list the supported versions in headers.
                config.DefaultApiVersion = new ApiVersion(1, 0);
                config.AssumeDefaultVersionWhenUnspecified = true;
                config.ReportApiVersions = true;
                config.ApiVersionReader = ApiVersionReader.Combine(new HeaderApiVersionReader("X-Version"), new QueryStringApiVersionReader("v"));
            });



            // The policy allows any origin, method and header and takes effect only through
            // UseCors("GlobalPolicy") in Configure.
            services.AddCors(o => o.AddPolicy("GlobalPolicy", builder =>
            {
                builder.AllowAnyOrigin()
                       .AllowAnyMethod()
                       .AllowAnyHeader();
            }));

            // Registered here so Configure can receive it as a parameter and call CreateNewColumns
            // once at startup.
            services.AddSingleton<SQLColumnManager>();
            services.AddSignalR();




        }

        /// <summary>
        /// Diese Methode erstellt die Request-Pipeline 
        /// </summary>
        /// <param name="app">Application Builder Object</param>
        public void Configure(IApplicationBuilder app, IWebHostEnvironment env, SQLColumnManager columnManager)
        {

            // The exception page and Swagger (JSON at /swagger/v1/swagger.json) are only served in
            // the Development environment.
            if (env.IsDevelopment())
            {

                app.UseDeveloperExceptionPage();
                app.UseSwagger();
                app.UseSwaggerUI(c => c.SwaggerEndpoint("/swagger/v1/swagger.json", "TicketsystemAPI v1"));
            }
            // Passes the singleton IHttpContextAccessor to Helper's static configJwt before any
            // request is served.
            Helper.configJwt(app.ApplicationServices.GetRequiredService<IHttpContextAccessor>());

            // Runs before routing, so the setup page, the index.html rewrite and the static files
            // answer before any controller is matched.
            addDefaultFileName(app);


            app.UseRouting();
            // UseCors must sit between UseRouting and UseEndpoints, and authentication must come
            // before authorization, or endpoints would run without the CORS headers or the user
            // identity.
            app.UseCors("GlobalPolicy");
            app.UseAuthentication();
            app.UseAuthorization();
            app.UseEndpoints(endpoints =>
            {
                endpoints.MapControllers();
                endpoints.MapHub<WebSocketApiController.WebSocketConnection>("/api/ws");
            });

            // Runs once while the pipeline is built, before requests are served.
            columnManager.CreateNewColumns();
            if (Configuration.GetValue<bool>("ServerFinding:FindAutomatically") == true)
            {
                // Publishes the API over DNS service discovery as "_TicketsystemAPI._tcp." with
                // the configured port, and a missing port reads as 0. Hostname and domain go out
                // as service properties; Advertise answers later queries, and Announce sends an
                // announcement right away.
                var sd = new ServiceDiscovery();
                var service = new ServiceProfile(
                    instanceName: "local.",
                    serviceName: "_TicketsystemAPI._tcp.",
                    port: Configuration.GetValue<UInt16>("ServerFinding:ServerPort"),
                    addresses: null);
                service.AddProperty("hostname", Configuration.GetValue<string>("ServerFinding:ServerName"));
                service.AddProperty("domainname", Configuration.GetValue<string>("ServerFinding:DomainName"));

                sd.AnswersContainsAdditionalRecords = true;
                sd.Advertise(service);
                sd.Announce(service);
            }
        }


        /// <summary>
        /// fügt index.html als defaultFile im root-verzeichnis hinzu
        /// falls eine ungültige route ohne eine Datei-endung sein soll, wird die index.html geladen
        /// Datei: wwwroot/index.html
        /// </summary>
        private void addDefaultFileName(IApplicationBuilder app)
        {
            // Runs on every request and re-reads the configuration each time. Setup counts as
            // incomplete if the license key is empty outside standalone mode, or if the connection
            // string, JWT issuer or JWT secret is empty.
            app.Use(async (context, next) =>
            {
                var LicenseKey = Configuration.GetValue<string>("LicenseKey");
                var ticketConStr = Configuration.GetValue<string>("ConnectionStrings:ticketsystem");
                var jwtConfigIssuer = Configuration.GetValue<string>("JwtConfig:Issuer");
                var jwtConfigSecret = Configuration.GetValue<string>("JwtConfig:Secret");
                var standalone = Configuration.GetValue<bool>("Standalone:isStandalone");


                if ((string.IsNullOrEmpty(LicenseKey) && !standalone) || string.IsNullOrEmpty(ticketConStr)
                    || string.IsNullOrEmpty(jwtConfigIssuer) || string.IsNullOrEmpty(jwtConfigSecret))
                {
                    // Only the root path gets the checklist page and ends the pipeline; other
                    // paths continue normally even while setup is incomplete.
                    if (context.Request.Path.Value == "/")
                    {
                        var itemAsHtml = new StringBuilder();
                        // One entry per setting, marked success or error. The license entry shows
                        // an error whenever the key is empty, even in standalone mode where the
                        // page can still appear because another value is missing.
                        itemAsHtml.Append(getNoCompleteItem(!string.IsNullOrEmpty(LicenseKey), "Lizenzschlüssel hinterlegt"));
                        itemAsHtml.Append(getNoCompleteItem(!string.IsNullOrEmpty(ticketConStr), "Datenbankverbindung Ticketsystem"));
                        itemAsHtml.Append(getNoCompleteItem(!string.IsNullOrEmpty(jwtConfigIssuer), "Sicherheit(JWT) > Firmenname"));
                        itemAsHtml.Append(getNoCompleteItem(!string.IsNullOrEmpty(jwtConfigSecret), "Sicherheit(JWT) > Passwort"));
                        // The path is relative to the process's current directory, and a missing
                        // file throws; "{{replaceable}}" in the template receives the generated
                        // entries.
                        var body = await File.ReadAllTextAsync("static_files/no_complete/no_complete.html");
                        body = body.Replace("{{replaceable}}", itemAsHtml.ToString());

                        context.Response.ContentType = "text/html";
                        await context.Response.WriteAsync(body);
                        return;
                    }
                }

                // Paths without a file extension outside the API are rewritten to /index.html so
                // client-side routes load the app. "/tickets/42" and "/" are rewritten, while
                // "/app.js", "/api/tickets" and "/api/ws" pass unchanged. Any path beginning with
                // "/api", e.g. "/apiary", also passes.
                if (!Path.HasExtension(context.Request.Path.Value))
                {
                    if (!context.Request.Path.Value.StartsWith("/api"))
                        context.Request.Path = "/index.html";
                }
                await next.Invoke();
            });

            // DefaultFilesOptions specifying the index.html as default file.
            var defaultfiles = new DefaultFilesOptions();
            // The default list holds several names, so clearing it leaves index.html as the only
            // default file. UseDefaultFiles only rewrites the path, so it must precede
            // UseStaticFiles.
            defaultfiles.DefaultFileNames.Clear();
            defaultfiles.DefaultFileNames.Add("index.html");

            app.UseDefaultFiles(defaultfiles);
            // Serves the web root set in Program, wwwroot under the base directory.
            app.UseStaticFiles();

            // Serves "static_files" under the current directory at the URL root, so images the
            // checklist page requests under ./no_complete/ resolve; a file present in both folders
            // comes from wwwroot, which is registered first.
            app.UseStaticFiles(new StaticFileOptions
            {
                FileProvider = new Microsoft.Extensions.FileProviders.PhysicalFileProvider(Path.Combine(Directory.GetCurrentDirectory(), "static_files")),
            });

        }


        /// <summary>
        /// Fills one checklist entry: success=false with "Lizenzschlüssel hinterlegt" gives class
        /// "item error", the image circle-error.png and that text as the heading.
        /// </summary>
        private string getNoCompleteItem(bool success, string text)
        {

            string htmlContent = "<div class=\"item {{class}}\"><img src=\"./no_complete/circle-{{class}}.png\"><h3>{{text}}</h3></div>";
            return htmlContent.Replace("{{class}}", success ? "success" : "error")
                .Replace("{{text}}", text);


        }
    }
}
