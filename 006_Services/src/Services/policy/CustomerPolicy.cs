using System.Data;
using System.Data.SqlClient;
using Microsoft.AspNetCore.Authorization;
using Models.Interfaces;

namespace Services.policy;
/// <summary>
/// Lets employees through unconditionally; customers only reach tickets of their own address that
/// are visible and released for online access.
/// </summary>
public class CustomerPolicy: AuthorizationHandler<CustomerRequirements>
{

	public ISQL Sql { get; }
	public IHttpContextAccessor HttpContextAccessor { get; }
    public Helper Helper { get; }
    public ILogger<CustomerPolicy> Logger { get; }
    public License License { get; }

    public CustomerPolicy(ISQL sql, IHttpContextAccessor httpContextAccessor, Helper helper, ILogger<CustomerPolicy> logger, License license)
    {
	    Sql = sql;
	    HttpContextAccessor = httpContextAccessor;
        Helper = helper;
        Logger = logger;
        License = license;
    }

   protected override async Task HandleRequirementAsync(AuthorizationHandlerContext context, CustomerRequirements requirement)
   {
	   var httpContext=HttpContextAccessor.HttpContext;
	   if (httpContext.User.IsInRole("employee"))
	   {
		   context.Succeed(requirement);
		   return;
	   }

	   // A missing ticketId header converts to 0, which is rejected below.
	   var ticketId = Convert.ToInt32((string) httpContext.Request.Headers["ticketId"]);
	   var keys = httpContext.Request.RouteValues.Keys.ToArray();

	   var workStepIdIndex = Array.IndexOf(keys, "workstepid");

	   // When the route carries a workstep, it must belong to the ticket from the header, so a
	   // customer cannot reach a foreign workstep through an own ticket.
	   if (workStepIdIndex >= 0)
	   {
		   var workStepId = Convert.ToInt32(httpContext.Request.RouteValues.Values.ToArray()[workStepIdIndex]);

		   //Prüft ob Arbeitschritt in Ticket ist
		   //SQl
		   var inTicket =
			   await Sql.Select(
				   "select t.ID from tickets ts join ticket t on t.id=ts.TICKETID where ts.ID=@workstepId and t.ID=@ticketId",
				   new List<SqlParameter>()
				   {
					   new SqlParameter("@workstepId", workStepId),
					   new SqlParameter("@ticketId", ticketId)
				   });

		   //wenn nicht im Ticket
		   if (inTicket.Rows.Count == 0)
		   {
			   context.Fail();
			   return;
		   }
	   }

	   //prüft ob jwt token einen id claim hat und ob die ticketId im Header gesetzt ist.
	   if (!context.User.HasClaim(c => c.Type == "id") || ticketId==0)
	   {
		   //wenn nicht cancel request
		   context.Fail();
		   return;
	   }

	   // Customer ID read from the JWT is the contact person ID matched against ansprechpartner.
	   var customerId = Helper.getIdFromJWT();

	   //Testet ob ticketId von der id des Kunden sichtbar ist und ob die Freigabe für Kunden gegeben ist
	   //SQL
	   var customerTickets =
		   await Sql.Select(
			   "select t.ID from ticket t join adressen a on t.Adresse = a.ID JOIN ansprechpartner ap on ap.adresse = a.ID where ap.ID = @customerId and t.Sichtbar = 1 and t.ID = @ticketId and t.OnlineFreigabe = 1",
			   new List<SqlParameter>()
			   {
				   new SqlParameter("@ticketId", ticketId),
				   new SqlParameter("@customerId", customerId)
			   });

	   //wenn nicht genau ein Datensatz gefunden wurde
	   if (customerTickets.Rows.Count!=1)
	   {
		   context.Fail();
		   return;
	   }

	   context.Succeed(requirement);
   }
}

public class CustomerRequirements:IAuthorizationRequirement{}
