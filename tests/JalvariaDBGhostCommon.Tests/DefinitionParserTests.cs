/*
 * Pins how the procedure, view and function parsers rewrite a definition's header. The object name
 * becomes [schema].[name], and CREATE or ALTER is set as asked. Comments, spacing and the body
 * pass through as given, and text that is not a matching header is returned unchanged.
 */
using System;
using Jalvaria.DBGhost.Common;
using Xunit;

namespace JalvariaDBGhostCommon.Tests
{
    public class DefinitionParserTests
    {
        [Fact]
        public void ProcedureIsRenamedAndKeptAsCreateOrTurnedIntoAlter()
        {
            const string definition = "CREATE PROCEDURE dbo.OldName @id int AS SELECT @id";

            // Only the keyword and the name change. The short form PROC is kept as written.
            // Without the last argument the result stays CREATE; with true it becomes ALTER.
            Assert.Equal("CREATE PROCEDURE [sales].[NewName] @id int AS SELECT @id",
                SprocDefinitionParser.Instance.Parse(definition, "sales", "NewName"));
            Assert.Equal("ALTER PROCEDURE [sales].[NewName] @id int AS SELECT @id",
                SprocDefinitionParser.Instance.Parse(definition, "sales", "NewName", true));
            Assert.Equal("CREATE PROC [sales].[NewName] AS SELECT 1",
                SprocDefinitionParser.Instance.Parse("CREATE PROC dbo.OldName AS SELECT 1", "sales", "NewName"));
        }

        [Fact]
        public void ViewAlterBecomesCreateAndTheBodyIsUntouched()
        {
            // The view parser writes CREATE in capitals even for a lower-case alter, and keeps the
            // following "view" in its original case.
            Assert.Equal("CREATE view [dbo].[v] AS SELECT 1 AS [x] FROM t",
                ViewDefinitionParser.Instance.Parse("alter view v AS SELECT 1 AS [x] FROM t", "dbo", "v"));
        }

        [Fact]
        public void FunctionNameIsReplaced()
        {
            Assert.Equal("CREATE FUNCTION [dbo].[f]() RETURNS int AS BEGIN RETURN 1 END",
                FunctionDefinitionParser.Instance.Parse("CREATE FUNCTION x.y() RETURNS int AS BEGIN RETURN 1 END", "dbo", "f"));
        }

        [Fact]
        public void CommentsBeforeAndInsideTheHeaderPassThrough()
        {
            const string definition = "-- create procedure a.b\r\n/* alter view c */ CREATE /* x */ PROCEDURE -- y\r\n [my proc] AS SELECT 1";

            Assert.Equal("-- create procedure a.b\r\n/* alter view c */ ALTER /* x */ PROCEDURE -- y\r\n [dbo].[p] AS SELECT 1",
                SprocDefinitionParser.Instance.Parse(definition, "dbo", "p", true));
        }

        [Fact]
        public void BracketedAndQuotedNamesWithEscapesAreReadAsOneName()
        {
            // "]]" inside brackets and a doubled quote inside double quotes are escapes. Each pair
            // is read as part of one name, so the two-part name is replaced whole.
            Assert.Equal("CREATE VIEW [dbo].[v] AS SELECT 1",
                ViewDefinitionParser.Instance.Parse("CREATE VIEW [my]]schema].\"a \"\"b\"\" c\" AS SELECT 1", "dbo", "v"));
        }

        [Fact]
        public void WordsThatOnlyStartLikeTheKeywordsAreLeftAlone()
        {
            // CREATED and ALTERED are not the keywords, and CREATE TABLE is not a view header, so
            // both inputs come back unchanged.
            Assert.Equal("CREATED ALTERED",
                ViewDefinitionParser.Instance.Parse("CREATED ALTERED", "dbo", "v"));
            Assert.Equal("CREATE TABLE t (a int)",
                ViewDefinitionParser.Instance.Parse("CREATE TABLE t (a int)", "dbo", "v"));
        }

        [Fact]
        public void ThreePartNameIsRefused()
        {
            // xUnit's Assert.Throws<Exception> passes only for exactly Exception, not for a type
            // derived from it.
            Assert.Throws<Exception>(() =>
                ViewDefinitionParser.Instance.Parse("CREATE VIEW db.dbo.v AS SELECT 1", "dbo", "v"));
        }
    }
}
