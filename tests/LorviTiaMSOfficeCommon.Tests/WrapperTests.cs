/*
 * Tests two things: WrapperSettings.CorrectArrayToZeroBased, and disposal of
 * ApplicationWrapperBase. The array test builds a one-based two-dimensional array in which each
 * cell holds its own "row,column" label. It then checks that the result starts at zero and keeps
 * its size, and that every value has moved down by one index. The wrapper tests count Quit calls
 * on NativeApp to show Quit reaches it once at most.
 */
using System;
using LorviTia.MSOffice.Common;
using Xunit;

namespace LorviTiaMSOfficeCommon.Tests
{
    public class WrapperTests
    {
        /// <summary>A native application object that counts its Quit calls (bound late, so public).</summary>
        public class NativeApp
        {
            public int QuitCalls;
            public void Quit() { QuitCalls++; }
        }

        static Array OneBased(int rows, int columns)
        {
            // Lower bounds of 1 in both dimensions, so cell (2,3) holds "2,3".
            Array a = Array.CreateInstance(typeof(object), new[] { rows, columns }, new[] { 1, 1 });
            for (int r = 1; r <= rows; r++)
                for (int c = 1; c <= columns; c++)
                    a.SetValue(r + "," + c, r, c);
            return a;
        }

        /// <summary>
        /// Single-row, single-column and non-square shapes would expose swapped dimensions.
        /// </summary>
        [Theory]
        [InlineData(3, 2)]
        [InlineData(1, 3)]
        [InlineData(3, 1)]
        [InlineData(2, 3)]
        public void CorrectArrayToZeroBasedKeepsEveryCellInPlace(int rows, int columns)
        {
            Array ret = WrapperSettings.CorrectArrayToZeroBased(OneBased(rows, columns));

            Assert.Equal(new[] { 0, 0 }, new[] { ret.GetLowerBound(0), ret.GetLowerBound(1) });
            Assert.Equal(new[] { rows, columns }, new[] { ret.GetLength(0), ret.GetLength(1) });
            for (int r = 0; r < rows; r++)
                for (int c = 0; c < columns; c++)
                    Assert.Equal((r + 1) + "," + (c + 1), ret.GetValue(r, c));
        }

        [Fact]
        public void DisposeQuitsOnceAndReleasesChildren()
        {
            NativeApp native = new NativeApp();
            ApplicationWrapperBase app = new ApplicationWrapperBase(native);
            // Passing app as the parent lets disposing app release the child too.
            ChildObjectWrapperBase child = new ChildObjectWrapperBase(new object(), app);

            app.Dispose();
            // The second Dispose must not quit again.
            app.Dispose();

            Assert.Equal(1, native.QuitCalls);
            Assert.True(app.QuitCalled);
            Assert.Null(app.GetWrappedObject());
            Assert.Null(child.GetWrappedObject());
        }

        [Fact]
        public void QuitThenDisposeQuitsOnce()
        {
            NativeApp native = new NativeApp();
            ApplicationWrapperBase app = new ApplicationWrapperBase(native);

            // An explicit Quit followed by Dispose must still release the wrapped object without
            // quitting twice.
            app.Quit();
            app.Dispose();

            Assert.Equal(1, native.QuitCalls);
            Assert.Null(app.GetWrappedObject());
        }
    }
}
