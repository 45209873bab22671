/*
 * Rewrites the generated documentation of five specific actions, found by comparing
 * operation.operationId with ids of the form "Controller_Action". Three upload actions and the
 * logo update get multipart/form-data inputs with hand-listed form fields in place of the
 * generated parameters, and the download action gets a binary 200 response. The checks run in
 * sequence and stop at the first match; an operation that matches none is left as it is. Matching
 * works only if operationId already has that form when this filter runs.
 */
namespace ValvoVex.DMZ.WebApi.Infrastructure.Swagger.Filters
{
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Web.Http.Description;

    using global::Swagger.Net;

    [ExcludeFromCodeCoverage]
    public class FileUploadDownloadFilter : IOperationFilter
    {
        public void Apply(Operation operation, SchemaRegistry schemaRegistry, ApiDescription apiDescription)
        {
            string operationId;

            operationId = GetOperationId("FolderContentController", "UploadFile");
            if (operation.operationId == operationId)
            {
                SetFileUploadDocumentation(operation);
                return;
            }

            operationId = GetOperationId("PackagesController", "UploadFile");
            if (operation.operationId == operationId)
            {
                SetPackageUploadDocumentation(operation);
                return;
            }

            operationId = GetOperationId("ReportsController", "ImportReport");
            if (operation.operationId == operationId)
            {
                SetReportImportDocumentation(operation);
                return;
            }

            operationId = GetOperationId("FilesController", "Download");
            if (operation.operationId == operationId)
            {
                SetFileDownloadParameter(operation);
                return;
            }

            operationId = GetOperationId("AppearanceSettingsController", "UpdateLogos");
            if (operation.operationId == operationId)
            {
                SetLogoImportDocumentation(operation);
            }
        }

        private static void SetFileDownloadParameter(Operation operation)
        {
            operation.produces = new[] { "application/octet-stream" };

            // Reads the existing "200" entry, so the download action must already document a 200
            // response or the lookup throws; type "file" marks the body as raw bytes in Swagger
            // 2.0.
            var response = operation.responses["200"];
            response.schema = new Schema { type = "file" };
        }

        private static void SetFileUploadDocumentation(Operation operation)
        {
            // Replaces the generated parameters with the folder Id path parameter before
            // SetCommonUploadDocumentation appends the form fields, so this order is required.
            operation.parameters = new List<Parameter>
            {
                new Parameter { name = "Id", type = "string", @in = "path", required = true, description = "Folder ID" },
            };

            SetCommonUploadDocumentation(operation);
        }

        private static void SetPackageUploadDocumentation(Operation operation)
        {
            // Uses an empty list rather than null because SetCommonUploadDocumentation calls Add
            // on it.
            operation.parameters = new List<Parameter>();

            SetCommonUploadDocumentation(operation);
        }

        private static void SetCommonUploadDocumentation(Operation operation)
        {
            // Appends to the existing consumes list, which must not be null, instead of replacing
            // the content types already listed.
            operation.consumes.Add("multipart/form-data");

            operation.parameters.Add(new Parameter { name = "hashtype", type = "string", @in = "formData", required = false, description = "Type of hash provided (sha-1, sha-256, sha-384, sha-512)" });
            operation.parameters.Add(new Parameter { name = "hash", type = "string", @in = "formData", required = false, description = "Hash of file" });
            // Only the file part is required; the optional hash is qualified by hashtype, which
            // names one of the four listed SHA variants.
            operation.parameters.Add(new Parameter { name = "file", type = "file", @in = "formData", required = true, description = "File contents" });
            operation.parameters.Add(new Parameter { name = "comments", type = "string", @in = "formData", required = false, description = "File upload comments" });
        }

        private static void SetReportImportDocumentation(Operation operation)
        {
            operation.consumes.Add("multipart/form-data");
            operation.parameters = new List<Parameter>
            {
                new Parameter { name = "file", type = "file", @in = "formData", required = true, description = "Report xml file" },
            };
        }

        private static void SetLogoImportDocumentation(Operation operation)
        {
            operation.consumes.Add("multipart/form-data");
            // All six fields are optional, so a request may change a single logo; the reset flags
            // and the branding switch are strings documented with the values 1 and 0.
            operation.parameters = new List<Parameter>
            {
                new Parameter { name = "leftlogo", type = "file", @in = "formData", required = false, description = "Left logo file" },
                new Parameter { name = "rightlogo", type = "file", @in = "formData", required = false, description = "Right logo file" },
                new Parameter { name = "backgroundlogo", type = "file", @in = "formData", required = false, description = "Header background logo file" },
                new Parameter { name = "usecustomnotifbranding", type = "string", @in = "formData", required = false, description = "Whether to enable or disable custom notification branding (1 or 0)" },
                new Parameter { name = "resetrightlogo", type = "string", @in = "formData", required = false, description = "When set to 1, resets the right logo to an empty image" },
                new Parameter { name = "resetbackgroundlogo", type = "string", @in = "formData", required = false, description = "When set to 1, resets the header background logo to an empty image" },
            };
        }

        private static string GetOperationId(string controller, string action)
        {
            // Strips the ten-character "Controller" suffix by length alone, so
            // "FolderContentController" (23 characters) keeps its first 13 characters, giving
            // "FolderContent_UploadFile"; callers must pass names that end in that suffix.
            return controller.Substring(0, controller.Length - "Controller".Length) + "_" + action;
        }
    }
}
