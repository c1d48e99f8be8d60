# Build script of the sample project: shows the version it builds, and fails when a source is missing.
grep AssemblyVersion AssemblyInfo.vb
test -f Source/Greeting.vb || exit 1
echo "TestApp built."
