# make: builds both programs and the stand-ins under stubs/.
# make test: builds everything and runs all the tests (DISPLAY must name an X server, such as Xvfb).
export LD_LIBRARY_PATH := $(CURDIR)/stubs/libtrackstick:$(CURDIR)/stubs/libsetupapi

all: stubs/libtrackstick/libtrackstick.so stubs/libsetupapi/libsetupapi.so
	dotnet build tests/Tests.vbproj

# Mono's Windows Forms now and then fails to open the X display as a process starts (about one start in a
# hundred, seen here, outside the tests too); a run that failed so is run once more.
test: all
	dotnet test --no-build tests/Tests.vbproj > tests/bin/test.log 2>&1; status=$$?; cat tests/bin/test.log; \
	if [ $$status -ne 0 ] && grep -q "Could not open display" tests/bin/test.log; then \
		dotnet test --no-build tests/Tests.vbproj; else exit $$status; fi

stubs/libtrackstick/libtrackstick.so: stubs/libtrackstick/trackstick.c
stubs/libsetupapi/libsetupapi.so: stubs/libsetupapi/setupapi.c
%.so:
	gcc -shared -fPIC -O2 -Wall -o $@ $^

# make start: the server stand-in on 127.0.0.1:$(PORT), Renvidor's settings pointed at it, then Renvidor.
PORT ?= 8080
start: all
	sed -i -E 's#<value>https?://[^/]+/#<value>http://127.0.0.1:$(PORT)/#' 001_Renvidor/src/bin/Debug/net48/Renvidor.exe.config
	mono stubs/TripServer/bin/Debug/net48/TripServer.exe http://127.0.0.1:$(PORT)/ stubs/TripServer/accounts stubs/TripServer/uploads & \
	PATH="$(CURDIR)/stubs/browser:$$PATH" mono 001_Renvidor/src/bin/Debug/net48/Renvidor.exe; kill $$!
