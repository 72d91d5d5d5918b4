# make test: builds both programs and runs all the tests (under Xvfb: DISPLAY must be set).
test:
	dotnet test tests/Tests.vbproj
