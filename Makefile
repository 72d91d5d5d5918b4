# make: builds both programs and the stand-ins under stubs/.
# make test: builds everything and runs all the tests (DISPLAY must name an X server, such as Xvfb).
export LD_LIBRARY_PATH := $(CURDIR)/stubs/libtrackstick

all: stubs/libtrackstick/libtrackstick.so
	dotnet build tests/Tests.vbproj

test: all
	dotnet test --no-build tests/Tests.vbproj

stubs/%.so: $$(wildcard $$(@D)/*.c)
	gcc -shared -fPIC -O2 -Wall -o $@ $^

start: all
	mono 001_Renvidor/src/bin/Debug/net48/Renvidor.exe
