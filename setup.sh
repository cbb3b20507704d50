#!/usr/bin/env bash
# Makes read-only the test files that must be so (git keeps no write bit).
set -e
cd "$(dirname "$0")"
chmod a-w TrueTestTester/devHost/ProdTest/TrueTestTester/TestFiles/HidDfu/readonly.dfu
chmod a-w TrueTestTester/devHost/ProdTest/TrueTestTester/TestFiles/read1.xuv TrueTestTester/devHost/ProdTest/TrueTestTester/TestFiles/read1.img
