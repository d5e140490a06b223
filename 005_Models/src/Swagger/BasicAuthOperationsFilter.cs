/*
 * Swagger operation filter that marks controller actions as needing the Bearer security scheme in
 * the generated OpenAPI document. An action counts as protected when it or its controller class
 * carries Authorize, unless its metadata carries AllowAnonymous. Other endpoints get no security
 * requirement.
 */
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc.Controllers;
using Microsoft.OpenApi.Models;
using Swashbuckle.AspNetCore.SwaggerGen;
using System;
using System.Linq;
using System.Reflection;

namespace Models.Swagger
{
    public class BasicAuthOperationsFilter : IOperationFilter
    {
        public void Apply(OpenApiOperation operation, OperationFilterContext ctx)
        {
            if (ctx.ApiDescription.ActionDescriptor is ControllerActionDescriptor controllerAction)
            {
                var allowAnonymous = ctx.ApiDescription.CustomAttributes().Any(a => a is AllowAnonymousAttribute);
                var authorized = ctx.ApiDescription.CustomAttributes().Any(a => a is AuthorizeAttribute) ||
                                 controllerAction.ControllerTypeInfo.GetCustomAttribute<AuthorizeAttribute>() != null;

                if (!allowAnonymous && authorized)
                {
                    operation.Security.Add(new OpenApiSecurityRequirement
                    {
                        [new OpenApiSecurityScheme
                        {
                            // The reference resolves by Id to a security scheme named Bearer that
                            // must be defined in the document. The empty scope list suits bearer
                            // tokens, which have no OAuth scopes.
                            Reference = new OpenApiReference
                            {
                                Type = ReferenceType.SecurityScheme,
                                Id = "Bearer"
                            }
                        }] = Array.Empty<string>()
                    });
                }
            }
        }
    }
}
