/*
 * Tests PathConfig's loading of test-path XML and its static selection helpers. One XML constant
 * uses every element kind, and the tests read back how each is stored: trimmed URLs, comments with
 * spaces replaced, dropped zero-percent categories and generated login pages. Further tests cover
 * drawing a category from cumulative percentage bands, keeping a thread on one category when
 * affinity is on, and handing out login pages in rotation or exclusively. Because PathConfig keeps
 * the loaded config and the login state in static members, each test loads its own XML through
 * TestData.Load before using them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace RentaTo.Tests
{
    public class PathConfigTests
    {
        /// <summary>
        /// The 'none' category has 0% and is expected to vanish; the URL has surrounding spaces
        /// that should be trimmed; 'user' appears twice to show both values are kept; PPLogin ids 3
        /// to 5 should give three pages.
        /// </summary>
        private const string Paths =
            "<TestConfig ThreadRelatedToCategory='True'>" +
            "<UserConfig name='user' value='ann' /><UserConfig name='site' value='s1' /><UserConfig name='user' value='bob' />" +
            "<TestCaseAssembly name='Cases.dll' type='Cases.Client' threadName='T' />" +
            "<PPLogin ppIDStart='3' ppIDEnd='5' ppext='.asp' random='false'>login</PPLogin>" +
            "<category comment='first' percentage='70'><path comment='home page'>" +
            "<URL> http://host/a.aspx </URL><QueryString name='q' value='1' /><PostData name='p' type='name' />" +
            "<Cookie name='c' value='v' /><HiddenInput name='__VIEWSTATE' value='value=' />" +
            "<HTTPHeader name='X-H' value='h' /><User-Agent name='User-Agent' value='UA' />" +
            "<HttpVersion name='HttpVersion' value='1.0' /><ResourceFile name='r' value='file.txt' />" +
            "</path></category>" +
            "<category comment='none' percentage='0'><path><URL>http://host/none</URL></path></category>" +
            "<category comment='second' percentage='30'><path><URL>http://host/b</URL></path></category>" +
            "</TestConfig>";

        /// <summary>
        /// Query strings, post data, cookies, hidden inputs and resource files are all stored as
        /// lists of PostDataType; this asserts there is exactly one and returns it.
        /// </summary>
        private static PostDataType Item(System.Collections.ArrayList list)
        {
            Assert.Single(list);
            return (PostDataType)list[0];
        }

        [Fact]
        public void ProcessReadsEveryElementKind()
        {
            TestCategories tc = TestData.Load(Paths);

            Assert.True(tc.threadRelatedToCategory);
            // Two, not three, because the 0% category is left out.
            Assert.Equal(2, tc.categoryList.Count);
            TestPath first = (TestPath)tc.categoryList[0];
            Assert.Equal("first", first.comment);
            SinglePath sp = (SinglePath)Assert.Single(first.pathList);
            Assert.Equal("home_page", sp.comment);
            Assert.Equal("1", Item(sp.queryString).data);
            PostDataType post = Item(sp.postData);
            // With type='name', the type text is stored as the data and the entry is flagged
            // ExternalData.
            Assert.Equal(new object[] { "p", "name", E_DataType.ExternalData }, new object[] { post.name, post.data, post.needData });
            Assert.Equal("v", Item(sp.cookies).data);
            Assert.Equal("value=", Item(sp.hiddenInputData).data);
            Assert.Equal("file.txt", Item(sp.resourceFileList).data);
            // HTTPHeader, User-Agent and HttpVersion elements all land in webRequestProperty, in
            // document order.
            Assert.Equal(new[] { "X-H=h", "User-Agent=UA", "HttpVersion=1.0" },
                sp.webRequestProperty.ToArray().Select(p => ((PostDataType)p).name + "=" + ((PostDataType)p).data));
            TestCaseAssembly dll = (TestCaseAssembly)Assert.Single(tc.TestCaseDlls);
            Assert.Equal("Cases.dll Cases.Client T", dll.name + " " + dll.type + " " + dll.threadName);
            Assert.False(tc.ppUserIDRandom);

            // GetUserConfig returns every value for a name in order, GetSingleUserConfig only the
            // first, and both return null for an unknown name.
            Assert.Equal(new[] { "ann", "bob" }, PathConfig.GetUserConfig("user"));
            Assert.Equal("ann", PathConfig.GetSingleUserConfig("user"));
            Assert.Null(PathConfig.GetUserConfig("missing"));
            Assert.Null(PathConfig.GetSingleUserConfig("missing"));
            Assert.Equal("http://host/a.aspx", PathConfig.GetPathURL(0, tc.categoryList));
            Assert.Equal("http://host/b", PathConfig.GetPathURL(1, tc.categoryList));
            Assert.Null(PathConfig.GetPathURL(2, tc.categoryList));
        }

        [Fact]
        public void NegativePercentageThrows()
        {
            Assert.Throws<ArgumentOutOfRangeException>(() => TestData.Load(
                "<TestConfig><category comment='bad' percentage='-1'><path><URL>u</URL></path></category></TestConfig>"));
        }

        /// <summary>
        /// Three categories of 50, 30 and 20 percent with no paths, used for the draw and affinity
        /// tests.
        /// </summary>
        private static TestCategories ThreeCategories(string affinity)
        {
            return TestData.Load("<TestConfig ThreadRelatedToCategory='" + affinity + "'>" +
                "<category comment='a' percentage='50' /><category comment='b' percentage='30' /><category comment='c' percentage='20' />" +
                "</TestConfig>");
        }

        [Fact]
        public void GetCategoryPicksTheBandOfTheDraw()
        {
            TestCategories tc = ThreeCategories("false");
            // Percentages are stored cumulatively from the end of the list: c keeps 20, b becomes
            // 20 + 30 = 50, a becomes 50 + 50 = 100, and maxPercentage holds the total.
            Assert.Equal(new[] { 100, 50, 20 }, tc.categoryList.ToArray().Select(c => ((TestPath)c).percentage));
            Assert.Equal(100, tc.maxPercentage);
            try
            {
                // Expected bands: a draw of 0 or 20 lands in c, 40 lands in b (above 20, up to
                // 50), and 60 lands in a (above 50).
                foreach (var draw in new[] { Tuple.Create(60, "a"), Tuple.Create(40, "b"), Tuple.Create(20, "c"), Tuple.Create(0, "c") })
                {
                    // FixedRandom ignores the requested range and returns the chosen draw; the
                    // finally block restores a real Random, since the generator is shared.
                    RandomUtils.ResetRandomObj(new FixedRandom((min, max) => draw.Item1));
                    Assert.Equal(draw.Item2, PathConfig.GetCategory(tc).comment);
                }
            }
            finally
            {
                RandomUtils.ResetRandomObj(new Random());
            }
        }

        [Fact]
        public void ThreadsKeepTheirCategoryUnderAffinity()
        {
            TestCategories tc = ThreeCategories("true");
            // With 10, AdjustThreads splits the threads by percentage: 50% of 10 = 5, 30% = 3, 20%
            // = 2.
            tc.m_iGarraBexThreads = 10;
            PathConfig.AdjustThreads();
            Assert.Equal(new[] { 5, 3, 2 }, tc.categoryList.ToArray().Select(c => ((TestPath)c).threadsLeft));

            var picked = new List<string>();
            for (int i = 0; i < 10; i++)
            {
                // Each thread is named and joined before the next starts, so shares are consumed
                // in list order; asking twice on one thread must give the same category.
                Thread t = new Thread(() =>
                {
                    string first = PathConfig.GetCategory(tc).comment;
                    Assert.Equal(first, PathConfig.GetCategory(tc).comment);
                    lock (picked) picked.Add(first);
                });
                t.Name = "worker" + i;
                t.Start();
                t.Join();
            }
            Assert.Equal("a a a a a b b b c c", string.Join(" ", picked));
            // An eleventh thread finds every share used up and gets an ArgumentException.
            Thread extra = new Thread(() => Assert.Throws<ArgumentException>(() => PathConfig.GetCategory(tc)));
            extra.Name = "worker10";
            extra.Start();
            extra.Join();

            tc.m_iGarraBexThreads = 0;
            // Zero threads cannot be split, so AdjustThreads throws.
            Assert.Throws<ApplicationException>(() => PathConfig.AdjustThreads());
        }

        [Fact]
        public void LoginPagesAreHandedOutOnceEach()
        {
            TestCategories tc = TestData.Load(Paths);
            // Pages run from ppIDStart to ppIDEnd inclusive, each built from the root text, the id
            // and ppext.
            Assert.Equal(new[] { "login3.asp", "login4.asp", "login5.asp" }, tc.PPLoginPages.ToArray());
            // A TestConfig after PPLogin leaves the login page root alone.
            Assert.Equal(new[] { "login1.asp" }, TestData.Load("<TestConfig><PPLogin ppIDStart='1' ppIDEnd='1' ppext='.asp'>login</PPLogin>" +
                "<TestConfig ThreadRelatedToCategory='True' /></TestConfig>").PPLoginPages.ToArray());
            // Reloaded because the load above replaced the static config and its page list.
            tc = TestData.Load(Paths);

            var round = new List<string>();
            // With id -1, GetPPPath hands out the next page in rotation and sets id to its index,
            // so the fourth call wraps to the first; a preset id such as 1 returns that index's
            // page.
            for (int i = 0; i < 4; i++)
            {
                int id = -1;
                round.Add(PathConfig.GetPPPath(tc, ref id));
                Assert.Equal(id, tc.PPLoginPages.IndexOf(round[i]));
            }
            Assert.Equal(round[0], round[3]);
            Assert.Equal(3, round.Distinct().Count());
            int fixedId = 1;
            Assert.Equal("login4.asp", PathConfig.GetPPPath(tc, ref fixedId));

            // GetPassportLoginPath holds each page for its caller; resetting frees them all, so
            // the three calls below get the three pages in order.
            PathConfig.ResetPassportLogin();
            int a = -1, b = -1, c = -1;
            Assert.Equal("login3.asp", PathConfig.GetPassportLoginPath(tc, ref a));
            Assert.Equal("login4.asp", PathConfig.GetPassportLoginPath(tc, ref b));
            Assert.Equal("login5.asp", PathConfig.GetPassportLoginPath(tc, ref c));
            // All others are in use, so a gets back the page it frees.
            Assert.Equal("login3.asp", PathConfig.GetPassportLoginPath(tc, ref a));
            // A fourth caller finds every page held.
            int fourth = -1;
            // Run as a task so the wait is bounded: the task must fault within 5 seconds with an
            // ApplicationException, which Wait wraps in an AggregateException.
            var wait = Task.Run(() => PathConfig.GetPassportLoginPath(tc, ref fourth));
            Assert.IsType<ApplicationException>(Assert.Throws<AggregateException>(() => wait.Wait(5000)).InnerException);
            // After a reset every page is free again, so the next caller gets the first.
            PathConfig.ResetPassportLogin();
            int d = -1;
            Assert.Equal("login3.asp", PathConfig.GetPassportLoginPath(tc, ref d));
        }
    }
}
