using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Folders;
using ValvoVex.DMZ.Application.Contracts.Folders.Content;
using ValvoVex.DMZ.Application.Contracts.Request;
using ValvoVex.DMZ.Application.Contracts.Result;
using ValvoVex.DMZ.Application.Contracts.Result.Errors;
using Xunit;

namespace ValvoVex.DMZ.Application.Contracts.Tests
{
    // The paging, sorting and error-mapping rules every list handler rests on.
    public class PagingAndErrorTests
    {
        [Fact]
        public void Paging_ChecksPageThenPerPage_AndClampsLargePages()
        {
            var request = new FolderContentRequest(7, page: 0, perPage: 0);
            var result = new GetFolderContentResult();

            Assert.False(request.IsPagingValid(result));
            var error = Assert.IsType<InvalidParametersError>(result.Error);
            Assert.Equal("page", Assert.Single(error.Errors).FieldName);

            request.SetPaging(1, 500);
            request.ClampPageSize();
            Assert.Equal(200, request.PerPage);
            Assert.True(request.IsPagingValid(new GetFolderContentResult()));
        }

        [Fact]
        public void PageBeyondTheLastPage_IsNotFound()
        {
            var request = new FolderContentRequest(7, page: 3, perPage: 10);
            var returned = new GetFolderContentResult { ActualPageNumber = 2, CalculatedPageSize = 10, TotalItems = 15 };

            Assert.False(request.IsPageSizeValid(returned, returned));
            Assert.Equal(ErrorType.ResourceNotFound, returned.Error.ErrorType);
        }

        [Fact]
        public void SortField_IsMatchedWithoutCase()
        {
            var request = new FolderContentRequest(7, sortField: "NAME");

            Assert.True(request.IsSortFieldValid(new GetFolderContentResult(), new List<string> { "name", "size" }));

            request.SetSorting("owner", "asc");
            var result = new GetFolderContentResult();
            Assert.False(request.IsSortFieldValid(result, new List<string> { "name", "size" }));
            Assert.Equal(ErrorType.InvalidParameters, result.Error.ErrorType);
        }

        [Fact]
        public void EngineCodes_MapToErrorTypes_UnlistedOnesAreInternal()
        {
            var map = new Dictionary<int, ErrorType> { { 2020, ErrorType.Forbidden } };
            var denied = new HasErrorResult();
            var other = new HasErrorResult();

            denied.SetError(2020, "no", map);
            other.SetError(100, "failed", map);

            Assert.Equal(ErrorType.PermissionDenied, denied.Error.ErrorType);
            Assert.Equal(2020, denied.Error.ErrorCode);
            Assert.Equal(ErrorType.InternalError, other.Error.ErrorType);
            Assert.False(other.IsSuccessful);
        }
    }
}
