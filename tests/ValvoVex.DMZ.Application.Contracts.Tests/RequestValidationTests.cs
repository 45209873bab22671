using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using ValvoVex.DMZ.Application.Contracts.Downloads;
using ValvoVex.DMZ.Application.Contracts.Files;
using ValvoVex.DMZ.Application.Contracts.Validation;
using Xunit;

namespace ValvoVex.DMZ.Application.Contracts.Tests
{
    // The request attributes as Web API model validation runs them.
    public class RequestValidationTests
    {
        private static List<ValidationResult> Validate(object request)
        {
            var results = new List<ValidationResult>();
            Validator.TryValidateObject(request, new ValidationContext(request), results, true);
            return results;
        }

        [Fact]
        public void DownloadValidateRequest_NeedsGuidFileIdAndHash()
        {
            Assert.Empty(Validate(new DownloadValidateRequest("0f8fad5b-d9cb-469f-a165-70867728950e", 12, "abc")));

            var errors = Validate(new DownloadValidateRequest("not-a-guid", 12, " "));

            Assert.Equal(new[] { "FileId", "Hash" }, errors.SelectMany(e => e.MemberNames).OrderBy(n => n));
            Assert.All(errors, e => Assert.Equal(Messages.IncorrectFields, e.ErrorMessage));
        }

        [Theory]
        [InlineData("report 2024.txt", true)]
        [InlineData("a<b.txt", false)]
        [InlineData("what?.txt", false)]
        public void UpdateFileRequest_NameRejectsReservedCharacters(string name, bool valid)
        {
            var errors = Validate(new UpdateFileRequest("0f8fad5b-d9cb-469f-a165-70867728950e") { Name = name });

            Assert.Equal(valid, errors.Count == 0);
            Assert.All(errors, e => Assert.Equal(Messages.InvalidFilename, e.ErrorMessage));
        }

        [Fact]
        public void FileRequest_IdIsRequired()
        {
            var errors = Validate(new FileRequest());

            Assert.Equal("Id", Assert.Single(errors).MemberNames.Single());
        }
    }
}
