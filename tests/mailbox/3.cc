From: Dave <dave@example.com>
To: Bob <bob@example.com>, Erin <erin@example.com>
Cc: Frank <frank@example.com>
Subject: =?utf-8?Q?Caf=C3=A9?= meeting
Date: Mon, 14 Dec 2026 12:00:00 +0000
Message-ID: <cc@example.com>
X-Tag: first
X-Tag: second
MIME-Version: 1.0
Content-Type: text/plain; charset=utf-8
Content-Transfer-Encoding: quoted-printable

Meet at the caf=C3=A9.
